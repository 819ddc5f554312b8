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

    public class SSHDisconnectedException : SSHException
    {
        public SSHDisconnectedException( string message )
            : base( message )
        {
        }
    }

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

    public class RejectedSSHHostKeyException : SSHException
    {
        public RejectedSSHHostKeyException( string message )
            : base( message )
        {
        }
    }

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

    public class SSHIncorrectPasswordException : SSHException
    {
        public SSHIncorrectPasswordException( string message )
            : base( message )
        {
        }
    }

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
