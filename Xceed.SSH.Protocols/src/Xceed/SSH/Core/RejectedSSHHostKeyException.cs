/*
 * An SSH exception raised when a server host key is rejected.
 */
namespace Xceed.SSH.Core
{
    public class RejectedSSHHostKeyException : SSHException
    {
        public RejectedSSHHostKeyException( string message )
            : base( message )
        {
        }
    }
}
