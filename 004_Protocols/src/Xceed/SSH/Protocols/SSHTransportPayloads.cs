using System.IO;
using System.Numerics;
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
            return SSHUInt32.Write( this.ReasonCode, stream )
              + SSHString.Write( this.Description, Encoding.UTF8, stream )
              + SSHString.Write( this.LanguageTag, Encoding.ASCII, stream );
        }
    }

    /// <summary>
    /// SSH_MSG_SERVICE_REQUEST and, with PacketType 6, SSH_MSG_SERVICE_ACCEPT.
    /// </summary>
    public class ServiceRequestPayload : SSHPacketPayload
    {
        public const byte PacketType = 5;
        public string ServiceName;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.ServiceName = SSHString.Read( stream, Encoding.ASCII, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHString.Write( this.ServiceName, Encoding.ASCII, stream );
        }
    }

    public class ServiceAcceptPayload : ServiceRequestPayload
    {
        public new const byte PacketType = 6;

        public override byte ID
        {
            get { return PacketType; }
        }
    }

    /// <summary>
    /// SSH_MSG_KEXINIT (RFC 4253 section 7.1): a random cookie, the ten name-lists of the
    /// algorithms in order of preference, and whether a guessed packet follows.
    /// </summary>
    public class KeyExchangeInitializationPayload : SSHPacketPayload
    {
        public const byte PacketType = 20;
        public byte[] Cookie = new byte[ 16 ];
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
            int count = 16;
            stream.Write( this.Cookie, 0, 16 );

            foreach( string[] list in this.NameLists )
                count += SSHNameList.Write( list, stream );

            return count + SSHBool.Write( this.FirstKeyExchangePacketFollows, stream ) + SSHUInt32.Write( this.Reserved, stream );
        }
    }

    public class NewKeysPayload : SSHPacketPayload
    {
        public const byte PacketType = 21;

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
            this.E = SSHMPInt.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHMPInt.Write( this.E, stream );
        }
    }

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
            SSHString.Read( stream, ref this.HostKey, ref count );
            this.F = SSHMPInt.Read( stream, ref count );
            SSHString.Read( stream, ref this.Signature, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHString.Write( this.HostKey, stream ) + SSHMPInt.Write( this.F, stream ) + SSHString.Write( this.Signature, stream );
        }
    }
}
