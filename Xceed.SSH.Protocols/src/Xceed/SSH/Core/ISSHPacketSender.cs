using System.Collections.Generic;
using System.IO;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// A link of the outbound chain; the last link writes the packet to the stream.
    /// </summary>
    public interface ISSHPacketSender
    {
        void WritePacket( IEnumerator<ISSHPacketSender> enumerator, Stream stream, SSHPacket packet, ref int count );
    }
}
