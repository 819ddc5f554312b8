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
            this.ChannelType = SSHString.Read( stream, Encoding.ASCII, ref count );
            this.SenderChannel = SSHUInt32.Read( stream, ref count );
            this.InitialWindowSize = SSHUInt32.Read( stream, ref count );
            this.MaximumPacketSize = SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHString.Write( this.ChannelType, Encoding.ASCII, stream )
              + SSHUInt32.Write( this.SenderChannel, stream )
              + SSHUInt32.Write( this.InitialWindowSize, stream )
              + SSHUInt32.Write( this.MaximumPacketSize, stream );
        }
    }
}
