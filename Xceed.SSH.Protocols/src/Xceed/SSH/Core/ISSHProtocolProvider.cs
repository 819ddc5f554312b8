namespace Xceed.SSH.Core
{
    /// <summary>
    /// Creates the protocol layers of a connection.
    /// </summary>
    public interface ISSHProtocolProvider
    {
        T CreateProtocol<T>( SSHConnectionManager connectionManager, object lowerProtocol );
    }
}
