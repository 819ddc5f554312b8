/*
 * An SSH exception for a password that the server refused.
 */
namespace Xceed.SSH.Core
{
    public class SSHIncorrectPasswordException : SSHException
    {
        public SSHIncorrectPasswordException( string message )
            : base( message )
        {
        }
    }
}
