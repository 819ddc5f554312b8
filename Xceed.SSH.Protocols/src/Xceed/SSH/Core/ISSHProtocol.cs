namespace Xceed.SSH.Core
{
    /// <summary>
    /// A protocol layer of a connection, such as the transport layer.
    /// </summary>
    public interface ISSHProtocol
    {
        object LowerProtocol
        {
            get;
        }

        /// <summary>
        /// Called before the connection closes, while packets can still be sent.
        /// </summary>
        void OnDisconnecting();
    }
}
