/*
 * Base exception of this code's SSH exception types, optionally wrapping an inner exception.
 */
using System;

namespace Xceed.SSH.Core
{
    public class SSHException : Exception
    {
        public SSHException( string message )
            : base( message )
        {
        }

        public SSHException( string message, Exception inner )
            : base( message, inner )
        {
        }
    }
}
