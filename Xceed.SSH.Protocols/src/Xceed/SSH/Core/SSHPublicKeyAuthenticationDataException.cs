/*
 * Exception about public-key authentication data. It takes a message or a format string with its
 * arguments.
 */
namespace Xceed.SSH.Core
{
    public class SSHPublicKeyAuthenticationDataException : SSHException
    {
        public SSHPublicKeyAuthenticationDataException( string message )
            : base( message )
        {
        }

        public SSHPublicKeyAuthenticationDataException( string format, params object[] args )
            : base( string.Format( format, args ) )
        {
        }
    }
}
