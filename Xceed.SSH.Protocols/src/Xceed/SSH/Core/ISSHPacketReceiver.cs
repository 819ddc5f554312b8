using System.Collections.Generic;
using System.IO;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// A link of the inbound chain: it reads what it owns from the stream and calls the next link
    /// through the enumerator. The last link creates the packet.
    /// </summary>
    public interface ISSHPacketReceiver
    {
        void ReadPacket( IEnumerator<ISSHPacketReceiver> enumerator, Stream stream, ref int packetLength, ref SSHPacket packet, ref int count );
    }
}
