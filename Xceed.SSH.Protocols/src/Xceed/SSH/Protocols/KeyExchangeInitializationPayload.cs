/*
 * Key exchange init message (type 20): a 16-byte cookie, ten name-lists, a first-packet-follows
 * flag and a reserved uint32, read and written in that order.
 */
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_KEXINIT (RFC 4253 section 7.1): a random cookie, the ten name-lists of the
    /// algorithms in order of preference, and whether a guessed packet follows.
    /// </summary>
    public class KeyExchangeInitializationPayload : SSHPacketPayload
    {
        public const byte PacketType = 20;
        /// <summary>
        /// The array must hold at least 16 bytes, because DoWrite writes exactly its first 16 and
        /// Stream.Write throws on a shorter array.
        /// </summary>
        public byte[] Cookie = new byte[ 16 ];
        /// <summary>
        /// The slots follow the message's order: key exchange, host key, then cipher, MAC,
        /// compression and language lists, each given client-to-server first and then
        /// server-to-client.
        /// </summary>
        public string[][] NameLists = new string[ 10 ][];
        public bool FirstKeyExchangePacketFollows;
        public int Reserved;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.Cookie = SSHByte.ReadBytes( stream, 16, ref count );

            for( int i = 0; i < this.NameLists.Length; i++ )
                this.NameLists[ i ] = SSHNameList.Read( stream, ref count );

            this.FirstKeyExchangePacketFollows = SSHBool.Read( stream, ref count );
            this.Reserved = SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            // Count starts at 16 for the cookie, which is written raw with no length prefix.
            int count = 16;
            stream.Write( this.Cookie, 0, 16 );

            foreach( string[] list in this.NameLists )
                count += SSHNameList.Write( list, stream );

            return count + SSHBool.Write( this.FirstKeyExchangePacketFollows, stream ) + SSHUInt32.Write( this.Reserved, stream );
        }
    }
}
