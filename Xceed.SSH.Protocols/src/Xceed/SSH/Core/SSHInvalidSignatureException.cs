namespace Xceed.SSH.Core
{
    /// <summary>
    /// The server's signature of the exchange hash does not verify with its host key.
    /// </summary>
    public class SSHInvalidSignatureException : SSHException
    {
        public SSHInvalidSignatureException( string message )
            : base( message )
        {
        }
    }
}
