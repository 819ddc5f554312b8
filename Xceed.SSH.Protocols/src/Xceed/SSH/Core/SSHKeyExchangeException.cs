/*
 * An SSH exception for a failed key exchange, optionally wrapping the cause.
 */
using System;

namespace Xceed.SSH.Core
{
    public class SSHKeyExchangeException : SSHException
    {
        public SSHKeyExchangeException( string message )
            : base( message )
        {
        }

        public SSHKeyExchangeException( string message, Exception inner )
            : base( message, inner )
        {
        }
    }
}
