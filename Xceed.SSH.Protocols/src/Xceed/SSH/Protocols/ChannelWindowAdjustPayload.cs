/*
 * Window adjust message (type 93): after the recipient channel comes a uint32 byte count, which
 * RFC 4254 defines as the bytes to add to the channel's window.
 */
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class ChannelWindowAdjustPayload : ChannelPayload
    {
        public const byte PacketType = 93;
        public int BytesToAdd;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            // The base read comes first because the channel number precedes the byte count on the
            // wire.
            base.DoRead( stream, ref count );
            this.BytesToAdd = SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return base.DoWrite( stream ) + SSHUInt32.Write( this.BytesToAdd, stream );
        }
    }
}
