/*
 * Message 52 with an empty body: reading consumes nothing and writing reports zero bytes.
 */
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class UserAuthenticationSuccessPayload : SSHPacketPayload
    {
        public const byte PacketType = 52;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
        }

        protected override int DoWrite( Stream stream )
        {
            return 0;
        }
    }
}
