/*
 * Exception raised by the proxy client. It takes a message, a message with an inner exception, or
 * a format string whose arguments go through string.Format.
 */
using System;

namespace Xceed.SSH.Core
{
    public class SSHProxyClientException : SSHException
    {
        public SSHProxyClientException( string message )
            : base( message )
        {
        }

        public SSHProxyClientException( string message, Exception inner )
            : base( message, inner )
        {
        }

        public SSHProxyClientException( string format, params object[] args )
            : base( string.Format( format, args ) )
        {
        }
    }
}
