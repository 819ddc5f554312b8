/*
 * Holds the parts of one SSH connection and guards its lifecycle with a state machine kept under
 * m_lock. The protected steps are meant to bracket each operation in order: TryStartConnectState,
 * then PerformConnect (during which the transport calls StartPacketIOManager), then
 * EndConnectingState; TryStartDisconnectState, then PerformDisconnect, then EndDisconnectingState;
 * OnAuthenticateStarting, then OnAuthenticateEnded. The Try and End steps check and change the
 * state under the lock, and the Perform steps run outside it. A connect that races a disconnect
 * therefore ends with the disconnect's state.
 */
using System;
using System.IO;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// Owns one SSH connection: its I/O provider, packet manager, protocol layers, state,
    /// sequence numbers and session identifier.
    /// </summary>
    public class SSHConnectionManager
    {
        public enum States
        {
            Disconnected,
            Connecting,
            StartingKeyExchange,
            Connected,
            Authenticating,
            Disconnecting
        }

        #region IOManager class

        /// <summary>
        /// Presents the I/O provider's streams to the packet manager.
        /// </summary>
        private class IOManager : ISSHIOManager
        {
            private ISSHIOProvider m_ioProvider;

            public IOManager( ISSHIOProvider ioProvider )
            {
                m_ioProvider = ioProvider;
            }

            /// <summary>
            /// Nothing to open here: PerformConnect already connected the I/O provider before the
            /// packet manager starts.
            /// </summary>
            public void DoConnect()
            {
            }

            public void DoDisconnect()
            {
                // Closing is left to the provider; ShutdownRead makes the same call.
                m_ioProvider.DoDisconnect();
            }

            /// <summary>
            /// A socket read only returns once the socket is closed.
            /// </summary>
            public void ShutdownRead()
            {
                m_ioProvider.DoDisconnect();
            }

            public Stream InputStream
            {
                get { return m_ioProvider.InputStream; }
            }

            public Stream OutputStream
            {
                get { return m_ioProvider.OutputStream; }
            }
        }

        #endregion

        #region protected fields

        /// <summary>
        /// Written under m_lock by the state machine methods. ConnectedInternal and
        /// AuthenticatedInternal are the flags that the public properties return.
        /// </summary>
        protected States StateInternal;
        protected ISSHIOProvider IOProviderInternal;
        protected SSHProtocolManager ProtocolManagerInternal;
        protected ISSHUtilityManager UtilityManagerInternal;
        protected ISSHTraceWriter TraceWriterInternal;
        protected SSHPacketIOManager PacketIOManagerInternal;
        protected SSHSequenceNumberGenerator SendSequenceNumberGeneratorInternal;
        protected ISSHKeyExchangeProvider KeyExchangeProviderInternal;
        protected ProxyClient ProxyInternal;
        /// <summary>
        /// Milliseconds that SSHPacketIOManager waits for payloads and for blocked sends. It is
        /// 60000 by default, and only derived classes can change it, through the field.
        /// </summary>
        protected int ReceivePayloadTimeoutInternal;
        /// <summary>
        /// Cleared by TryStartConnectState, so each new connection takes the hash of its own first
        /// key exchange.
        /// </summary>
        protected byte[] SessionIdentifierInternal;
        /// <summary>
        /// Set true by EndConnectingState and false by TryStartDisconnectState.
        /// </summary>
        protected bool ConnectedInternal;
        /// <summary>
        /// Raised by OnAuthenticateEnded and cleared by TryStartDisconnectState.
        /// </summary>
        protected bool AuthenticatedInternal;

        #endregion

        /// <summary>
        /// Guards StateInternal and both flags, and is exposed through SynchronizingLock.
        /// </summary>
        private readonly object m_lock = new object();

        public SSHConnectionManager( ISSHIOProvider ioProvider, ISSHProtocolProvider protocolProvider, ISSHUtilityManager utilityManager )
        {
            this.IOProviderInternal = ioProvider;
            this.UtilityManagerInternal = utilityManager;
            // Traces are dropped until a different writer is put in TraceWriterInternal; the
            // packet manager copies this writer when it connects.
            this.TraceWriterInternal = new SSHNullTraceWriter();
            this.PacketIOManagerInternal = new SSHPacketIOManager();
            this.SendSequenceNumberGeneratorInternal = new SSHSequenceNumberGenerator();
            // The protocol manager receives this instance along with protocolProvider.
            this.ProtocolManagerInternal = new SSHProtocolManager( this, protocolProvider );
            this.ReceivePayloadTimeoutInternal = 60000;
            this.StateInternal = States.Disconnected;
        }

        #region public properties

        public ISSHTraceWriter TraceWriter
        {
            get { return this.TraceWriterInternal; }
        }

        public ISSHUtilityManager UtilityManager
        {
            get { return this.UtilityManagerInternal; }
        }

        /// <summary>
        /// Null for a direct connection.
        /// </summary>
        public ProxyClient Proxy
        {
            get { return this.ProxyInternal; }
            set { this.ProxyInternal = value; }
        }

        /// <summary>
        /// In milliseconds.
        /// </summary>
        public int ReceivePayloadTimeout
        {
            get { return this.ReceivePayloadTimeoutInternal; }
        }

        public SSHProtocolManager ProtocolManager
        {
            get { return this.ProtocolManagerInternal; }
        }

        public SSHPacketIOManager PacketIOManager
        {
            get { return this.PacketIOManagerInternal; }
        }

        public ISSHIOProvider IOProvider
        {
            get { return this.IOProviderInternal; }
        }

        /// <summary>
        /// The transport's outgoing packet sequence number.
        /// </summary>
        public SSHSequenceNumberGenerator SendSequenceNumberGenerator
        {
            get { return this.SendSequenceNumberGeneratorInternal; }
        }

        public ISSHKeyExchangeProvider KeyExchangeProvider
        {
            get { return this.KeyExchangeProviderInternal; }
            set { this.KeyExchangeProviderInternal = value; }
        }

        public object SynchronizingLock
        {
            // The same lock that the state machine uses, so holding it from outside blocks every
            // state change.
            get { return m_lock; }
        }

        /// <summary>
        /// The exchange hash of the first key exchange (RFC 4253 section 7.2).
        /// </summary>
        public byte[] SessionIdentifier
        {
            get { return this.SessionIdentifierInternal; }
            set { this.SessionIdentifierInternal = value; }
        }

        public bool Connected
        {
            get { return this.ConnectedInternal; }
        }

        public bool Authenticated
        {
            get { return this.AuthenticatedInternal; }
        }

        #endregion

        #region state machine

        protected void RevertState( States state )
        {
            // Sets the state without checking the current one, unlike the Try and End steps.
            lock( m_lock )
            {
                this.StateInternal = state;
            }
        }

        protected bool TryStartConnectState()
        {
            lock( m_lock )
            {
                // Succeeds from Disconnected or from Connecting, so a retry while Connecting is
                // allowed; from Connected, StartingKeyExchange, Authenticating or Disconnecting it
                // returns false and changes nothing.
                if( ( this.StateInternal != States.Disconnected ) && ( this.StateInternal != States.Connecting ) )
                    return false;

                this.StateInternal = States.Connecting;
                this.SessionIdentifierInternal = null;

                return true;
            }
        }

        /// <summary>
        /// Opens the I/O provider; the transport layer then exchanges identifications and starts
        /// the packet manager.
        /// </summary>
        protected void PerformConnect()
        {
            this.IOProviderInternal.DoConnect( this );
        }

        /// <summary>
        /// Starts reading packets once the identification strings are exchanged.
        /// </summary>
        public void StartPacketIOManager()
        {
            // Each call wraps the provider in a new IOManager and starts a new reader on its
            // streams.
            this.PacketIOManagerInternal.DoConnect( this, new IOManager( this.IOProviderInternal ), this.ProtocolManagerInternal );
        }

        /// <summary>
        /// Fails a successful connect when a disconnect took over the state meanwhile.
        /// </summary>
        protected bool EndConnectingState( bool result )
        {
            lock( m_lock )
            {
                // For example, if TryStartDisconnectState ran during PerformConnect, the state is
                // Disconnecting, so even a true result returns false and Connected stays false.
                if( !result || ( this.StateInternal != States.Connecting ) )
                    return false;

                this.StateInternal = States.Connected;
                this.ConnectedInternal = true;

                return true;
            }
        }

        protected bool TryStartDisconnectState()
        {
            lock( m_lock )
            {
                // Only the first of several concurrent disconnects gets true.
                if( ( this.StateInternal == States.Disconnected ) || ( this.StateInternal == States.Disconnecting ) )
                    return false;

                this.StateInternal = States.Disconnecting;
                // Both flags clear at once, so callers see the connection as gone before any
                // teardown runs.
                this.ConnectedInternal = false;
                this.AuthenticatedInternal = false;

                return true;
            }
        }

        /// <summary>
        /// Sends the disconnect message through the transport, then closes the packet manager and
        /// the I/O provider; with force, they are closed even when the message cannot be sent.
        /// </summary>
        protected void PerformDisconnect( bool force )
        {
            try
            {
                this.ProtocolManagerInternal.OnDisconnecting();
            }
            catch
            {
                if( !force )
                    throw;
            }
            finally
            {
                // The packet manager's DoDisconnect already reaches the provider through
                // ShutdownRead, so the provider's DoDisconnect runs twice here and has to tolerate
                // a repeated call.
                this.PacketIOManagerInternal.DoDisconnect();
                this.IOProviderInternal.DoDisconnect();
            }
        }

        protected void EndDisconnectingState()
        {
            lock( m_lock )
            {
                // Unconditional: whatever the state is, it ends at Disconnected, from which
                // TryStartConnectState can succeed.
                this.StateInternal = States.Disconnected;
            }
        }

        protected void OnAuthenticateStarting()
        {
            lock( m_lock )
            {
                // A second authentication while one runs, or one before connecting, fails here at
                // once.
                if( this.StateInternal != States.Connected )
                    throw new InvalidOperationException( "Authentication needs a connected client that is not already authenticating; the state is " + this.StateInternal + "." );

                this.StateInternal = States.Authenticating;
            }
        }

        protected void OnAuthenticateEnded( bool authenticated )
        {
            lock( m_lock )
            {
                // Returns to Connected only from Authenticating, so a disconnect that moved the
                // state meanwhile is not overwritten.
                if( this.StateInternal == States.Authenticating )
                    this.StateInternal = States.Connected;

                // Using |= means a later failed attempt never clears an earlier success, and a
                // success that ends after Connected was cleared leaves the flag false.
                this.AuthenticatedInternal |= authenticated && this.ConnectedInternal;
            }
        }

        #endregion
    }
}
