using System;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// Creates each protocol layer with the connection manager and the layer below it.
    /// </summary>
    public class SSHProtocolProvider : ISSHProtocolProvider
    {
        public T CreateProtocol<T>( SSHConnectionManager connectionManager, object lowerProtocol )
        {
            return ( T )Activator.CreateInstance( typeof( T ), connectionManager, lowerProtocol );
        }
    }
}
