/*
 * Receive-only message 53. It reads a banner text decoded as UTF-8 and then a language tag as
 * ASCII; writing throws NotSupportedException.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class UserAuthenticationBannerPayload : SSHPacketPayload
    {
        public const byte PacketType = 53;
        public string Message;
        public string LanguageTag;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.Message = SSHString.Read( stream, Encoding.UTF8, ref count );
            this.LanguageTag = SSHString.Read( stream, Encoding.ASCII, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            throw new System.NotSupportedException();
        }
    }
}
