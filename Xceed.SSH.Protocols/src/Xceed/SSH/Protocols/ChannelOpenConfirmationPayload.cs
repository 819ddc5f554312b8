/*
 * Reads SSH_MSG_CHANNEL_OPEN_CONFIRMATION (code 91). After ChannelPayload's fields come the sender
 * channel, the initial window size and the maximum packet size. Writing throws
 * NotSupportedException.
 */
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class ChannelOpenConfirmationPayload : ChannelPayload
    {
        public const byte PacketType = 91;
        public int SenderChannel;
        public long InitialWindowSize;
        public long MaximumPacketSize;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            this.SenderChannel = SSHUInt32.Read( stream, ref count );
            // The uint cast keeps large sizes positive: 0xFFFFFFFF becomes 4294967295, not -1.
            this.InitialWindowSize = ( uint )SSHUInt32.Read( stream, ref count );
            this.MaximumPacketSize = ( uint )SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            throw new System.NotSupportedException();
        }
    }
}
