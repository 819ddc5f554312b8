using System;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// Raised when a wait for data, a packet or new keys lasts longer than its timeout (ms).
    /// </summary>
    public class SSHTimeoutException : SSHException
    {
        public readonly int Timeout;

        public SSHTimeoutException( int timeout, string message )
            : this( timeout, message, null, null )
        {
        }

        public SSHTimeoutException( int timeout, string message, string expected )
            : this( timeout, message, expected, null )
        {
        }

        public SSHTimeoutException( int timeout, string message, string expected, Exception inner )
            : base( string.Format( "{0} timed out after {1}ms{2}", message, timeout, ( expected == null ) ? "." : " waiting for " + expected + "." ), inner )
        {
            this.Timeout = timeout;
        }
    }
}
