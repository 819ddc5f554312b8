/*
 * Key exchange init message (type 30), used only for sending. Its only field, e, is written as an
 * SSH mpint, and reading the message throws NotSupportedException.
 */
using System.IO;
using System.Numerics;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_KEXDH_INIT: the client's e.
    /// </summary>
    public class KeyExchangeDHInitPayload : SSHPacketPayload
    {
        public const byte PacketType = 30;
        public BigInteger E;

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
            // The mpint encoding carries its own length, so e alone makes up the whole payload.
            return SSHMPInt.Write( this.E, stream );
        }
    }
}
