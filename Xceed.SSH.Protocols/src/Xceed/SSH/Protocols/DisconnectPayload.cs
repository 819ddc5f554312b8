/*
 * Disconnect message (type 1), with no channel number: a uint32 reason code, a UTF-8 description
 * and an ASCII language tag, read and written in that fixed order.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_DISCONNECT (RFC 4253 section 11.1).
    /// </summary>
    public class DisconnectPayload : SSHPacketPayload
    {
        public const byte PacketType = 1;
        public int ReasonCode;
        public string Description;
        public string LanguageTag;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.ReasonCode = SSHUInt32.Read( stream, ref count );
            this.Description = SSHString.Read( stream, Encoding.UTF8, ref count );
            this.LanguageTag = SSHString.Read( stream, Encoding.ASCII, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            // Each writer returns the bytes it wrote, and their sum is the payload length. A
            // description whose UTF-8 form is longer than its character count is therefore still
            // counted correctly.
            return SSHUInt32.Write( this.ReasonCode, stream )
              + SSHString.Write( this.Description, Encoding.UTF8, stream )
              + SSHString.Write( this.LanguageTag, Encoding.ASCII, stream );
        }
    }
}
