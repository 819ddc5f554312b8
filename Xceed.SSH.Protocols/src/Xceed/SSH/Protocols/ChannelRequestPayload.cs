/*
 * Channel request message (type 98): recipient channel, ASCII request type and want-reply flag,
 * followed by the type's own fields. Those fields are kept as opaque bytes and are never parsed
 * here.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_CHANNEL_REQUEST: the request type, want-reply, and the type's fields as raw bytes.
    /// </summary>
    public class ChannelRequestPayload : ChannelPayload
    {
        public const byte PacketType = 98;
        public string RequestType;
        public bool WantReply;
        public byte[] RequestData = new byte[ 0 ];

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            this.RequestType = SSHString.Read( stream, Encoding.ASCII, ref count );
            this.WantReply = SSHBool.Read( stream, ref count );

            // Everything left in the stream after want-reply becomes RequestData, so the stream
            // passed in must end exactly where this payload ends.
            MemoryStream rest = new MemoryStream();
            stream.CopyTo( rest );
            this.RequestData = rest.ToArray();
            // The copied bytes are added to count by hand, because CopyTo does not update it.
            count += this.RequestData.Length;
        }

        protected override int DoWrite( Stream stream )
        {
            int count = base.DoWrite( stream ) + SSHString.Write( this.RequestType, Encoding.ASCII, stream ) + SSHBool.Write( this.WantReply, stream );

            // RequestData is written raw, with no length prefix; the reader recovers it by reading
            // to the end of the stream.
            stream.Write( this.RequestData, 0, this.RequestData.Length );

            return count + this.RequestData.Length;
        }
    }
}
