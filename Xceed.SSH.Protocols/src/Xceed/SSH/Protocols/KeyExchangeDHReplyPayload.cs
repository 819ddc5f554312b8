/*
 * Key exchange reply (type 31), used only for receiving: the host key blob, the server value f and
 * the signature, read in wire order. Writing throws NotSupportedException.
 */
using System.IO;
using System.Numerics;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_KEXDH_REPLY: the host key, the server's f and its signature of the exchange hash.
    /// </summary>
    public class KeyExchangeDHReplyPayload : SSHPacketPayload
    {
        public const byte PacketType = 31;
        public byte[] HostKey;
        public BigInteger F;
        public byte[] Signature;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            // The host key and the signature are kept as raw string bytes; this class neither
            // parses nor checks them.
            SSHString.Read( stream, ref this.HostKey, ref count );
            // F is only read here; this class does not check its range.
            this.F = SSHMPInt.Read( stream, ref count );
            SSHString.Read( stream, ref this.Signature, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            throw new System.NotSupportedException();
        }
    }
}
