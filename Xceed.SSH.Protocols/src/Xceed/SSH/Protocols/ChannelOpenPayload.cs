/*
 * Writes SSH_MSG_CHANNEL_OPEN (code 90): an ASCII channel type, the sender channel, the initial
 * window size and the maximum packet size. The class is only sent, so reading throws
 * NotSupportedException.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_CHANNEL_OPEN, which carries the client's channel number.
    /// </summary>
    public class ChannelOpenPayload : SSHPacketPayload
    {
        public const byte PacketType = 90;
        public string ChannelType;
        public int SenderChannel;
        public int InitialWindowSize;
        public int MaximumPacketSize;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            throw new System.NotSupportedException();
        }

        protected override int DoWrite( Stream stream )
        {
            // The sum is the body size. For "session" it is 4 + 7 + 3 × 4 = 23 bytes, and
            // SSHPacketPayload.Write adds the ID byte for a total of 24.
            return SSHString.Write( this.ChannelType, Encoding.ASCII, stream )
              + SSHUInt32.Write( this.SenderChannel, stream )
              + SSHUInt32.Write( this.InitialWindowSize, stream )
              + SSHUInt32.Write( this.MaximumPacketSize, stream );
        }
    }
}
