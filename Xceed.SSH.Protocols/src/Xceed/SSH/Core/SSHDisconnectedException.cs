/*
 * An SSH exception thrown once the packet stream has ended.
 */
namespace Xceed.SSH.Core
{
    public class SSHDisconnectedException : SSHException
    {
        public SSHDisconnectedException( string message )
            : base( message )
        {
        }
    }
}
