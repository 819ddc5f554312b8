using System;
using System.Collections.Generic;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// The stack of protocol layers of one connection, each layered on a lower one.
    /// </summary>
    public class SSHProtocolManager
    {
        protected SSHConnectionManager ConnectionManagerInternal;
        protected ISSHProtocolProvider ProtocolProviderInternal;
        protected List<ISSHProtocol> ProtocolsInternal = new List<ISSHProtocol>();

        public SSHProtocolManager( SSHConnectionManager connectionManager, ISSHProtocolProvider protocolProvider )
        {
            this.ConnectionManagerInternal = connectionManager;
            this.ProtocolProviderInternal = protocolProvider;
        }

        /// <summary>
        /// The first layer of type T (or one that derives from or implements it); null when there
        /// is none and throwIfMissing is false.
        /// </summary>
        public T GetProtocol<T>( bool throwIfMissing )
        {
            return this.GetProtocol<T>( throwIfMissing, false );
        }

        /// <summary>
        /// With exactType, only a layer whose type is T itself.
        /// </summary>
        public T GetProtocol<T>( bool throwIfMissing, bool exactType )
        {
            lock( this.ProtocolsInternal )
            {
                foreach( ISSHProtocol protocol in this.ProtocolsInternal )
                {
                    if( exactType ? ( protocol.GetType() == typeof( T ) ) : ( protocol is T ) )
                        return ( T )protocol;
                }
            }

            if( throwIfMissing )
                throw new InvalidOperationException( "The connection has no " + typeof( T ).Name + " layer." );

            return default( T );
        }

        /// <summary>
        /// A layer of type T on lowerProtocol: with reuseExisting, the one already there, else a
        /// new one from the protocol provider.
        /// </summary>
        public T LayerProtocol<T>( object lowerProtocol, bool reuseExisting )
        {
            lock( this.ProtocolsInternal )
            {
                if( reuseExisting )
                {
                    foreach( ISSHProtocol protocol in this.ProtocolsInternal )
                    {
                        if( ( protocol is T ) && ( protocol.LowerProtocol == lowerProtocol ) )
                            return ( T )protocol;
                    }
                }

                T created = this.ProtocolProviderInternal.CreateProtocol<T>( this.ConnectionManagerInternal, lowerProtocol );
                this.ProtocolsInternal.Add( ( ISSHProtocol )created );

                return created;
            }
        }

        /// <summary>
        /// Tells each layer, top first, that the connection closes.
        /// </summary>
        public void OnDisconnecting()
        {
            List<ISSHProtocol> protocols;

            lock( this.ProtocolsInternal )
            {
                protocols = new List<ISSHProtocol>( this.ProtocolsInternal );
            }

            protocols.Reverse();

            foreach( ISSHProtocol protocol in protocols )
                protocol.OnDisconnecting();
        }
    }
}
