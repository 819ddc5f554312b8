/*
 * Reads SSH_MSG_CHANNEL_OPEN_FAILURE (code 92). After ChannelPayload's fields, it reads a reason
 * code, a UTF-8 description and an ASCII language tag, in that order. Writing is not supported and
 * throws NotSupportedException.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class ChannelOpenFailurePayload : ChannelPayload
    {
        public const byte PacketType = 92;
        public int ReasonCode;
        public string Description;
        public string LanguageTag;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            this.ReasonCode = SSHUInt32.Read( stream, ref count );
            this.Description = SSHString.Read( stream, Encoding.UTF8, ref count );
            this.LanguageTag = SSHString.Read( stream, Encoding.ASCII, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            throw new System.NotSupportedException();
        }
    }
}
