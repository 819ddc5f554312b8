/*
 * Runs the client side of the SSH transport. Connect swaps identification lines on the raw streams
 * and starts the packet manager, whose reader passes every inbound packet through ReadPacket;
 * every outbound packet goes through WritePacket. KeyExchange, DeriveKeys and
 * UseNewKeysClientToServer are called in that order. Client-to-server keys are staged in the
 * Pending fields and switched in WritePacket right after NEWKEYS goes out. Server-to-client keys
 * are staged through the public server-to-client properties under NewKeysLock and switched by the
 * reader when the server's NEWKEYS arrives, with KeyExchangeInProgressInternal,
 * BlockSends/AllowSends and the two events keeping traffic in step with an exchange.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Numerics;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// The SSH transport layer (RFC 4253): identification exchange, the binary packet protocol
    /// with encryption and MAC, algorithm negotiation, Diffie-Hellman key exchange with the host
    /// key's signature checked, key derivation, service requests and disconnection. It is the
    /// first link of the packet manager's inbound and outbound chains.
    /// </summary>
    public class SSHTransportLayerProtocol : ISSHTransportLayerProtocol, ISSHProtocol, ISSHPacketReceiver, ISSHPacketSender
    {
        /// <summary>
        /// Raised with remote true for a server DISCONNECT, and with remote false when a key
        /// exchange the server started fails on the pool thread.
        /// </summary>
        public delegate void DisconnectedEventHandler( bool remote, int reasonCode, string description, string languageTag );

        /// <summary>
        /// Sent with CR LF during Connect but hashed without it as V_C in the exchange hash.
        /// </summary>
        public const string ClientSSHIdentificationString = "SSH-2.0-SSHClient_" + _XceedVersionInfo.BaseVersion;

        /// <summary>
        /// The largest packet read (RFC 4253 section 6.1 asks for 35000 at least).
        /// </summary>
        public const int MaximumPacketLength = 256 * 1024;

        /// <summary>
        /// Bytes derived per key, IV and MAC key: enough for every algorithm offered.
        /// </summary>
        protected const int DerivedKeyLength = 64;

        #region protected fields

        protected SSHConnectionManager ConnectionManagerInternal;
        protected SSHPacketIOManager PacketIOManagerInternal;
        protected DefaultSSHEncryptionAlgorithmFactory EncryptionAlgorithmFactoryInternal = new DefaultSSHEncryptionAlgorithmFactory();
        protected SSHPublicKeyAlgorithmFactory PublicKeyAlgorithmFactoryInternal = new SSHPublicKeyAlgorithmFactory();
        /// <summary>
        /// Stored without CR LF, since ReadLine drops them, which is the form the exchange hash
        /// needs.
        /// </summary>
        protected string ServerSSHIdentificationStringInternal;

        /// <summary>
        /// Null until the first NEWKEYS, so packets go out in clear and with no MAC bytes;
        /// WritePacket swaps these from the Pending fields.
        /// </summary>
        protected ICryptoTransform EncryptorInternal;
        protected KeyedHashAlgorithm MacClientToServerInternal;
        /// <summary>
        /// Padding alignment in bytes; 8 before any cipher is the minimum the binary packet
        /// protocol allows.
        /// </summary>
        protected int BlockSizeClientToServerInternal = 8;
        protected ICryptoTransform DecryptorInternal;
        protected KeyedHashAlgorithm MacServerToClientInternal;
        protected int BlockSizeServerToClientInternal = 8;
        /// <summary>
        /// Counts server packets from zero, one per packet read, and feeds the MAC check; the send
        /// counter lives in the connection manager instead.
        /// </summary>
        protected int ReceiveSequenceNumberInternal;

        /// <summary>
        /// Written by the key exchange side under NewKeysLock and read by
        /// InstallNewKeysServerToClient; a null algorithm or integrity key there means the exchange
        /// failed.
        /// </summary>
        protected ISSHEncryptionAlgorithm NewEncryptionAlgorithmServerToClientInternal;
        protected ISSHDataIntegrityAlgorithm NewDataIntegrityAlgorithmServerToClientInternal;
        protected ISSHCompressionAlgorithm NewCompressionAlgorithmServerToClientInternal;
        protected byte[] NewEncryptionIVServerToClientInternal;
        protected byte[] NewEncryptionKeyServerToClientInternal;
        protected byte[] NewIntegrityKeyServerToClientInternal;

        protected int DisconnectReasonCodeInternal;
        protected string DisconnectDescriptionInternal;
        protected string DisconnectLanguageTagInternal;

        /// <summary>
        /// The client-to-server keys that take effect right after NEWKEYS is sent.
        /// </summary>
        protected ICryptoTransform PendingEncryptorInternal;
        protected KeyedHashAlgorithm PendingMacClientToServerInternal;
        protected int PendingBlockSizeClientToServerInternal;

        /// <summary>
        /// True from the start of a key exchange until the server's NEWKEYS.
        /// </summary>
        protected bool KeyExchangeInProgressInternal;

        protected readonly object NewKeysLockInternal = new object();
        /// <summary>
        /// Manual-reset events stay set for any number of waiters until KeyExchange resets them for
        /// the next exchange.
        /// </summary>
        protected ManualResetEvent NewKeysReceivedEventInternal = new ManualResetEvent( false );
        protected ManualResetEvent NewKeysInstalledEventInternal = new ManualResetEvent( false );

        #endregion

        /// <summary>
        /// Built through SSHProtocolProvider with the connection manager and the lower protocol,
        /// which this layer does not use.
        /// </summary>
        public SSHTransportLayerProtocol( SSHConnectionManager connectionManager, object lowerProtocol )
        {
            this.ConnectionManagerInternal = connectionManager;
            this.PacketIOManagerInternal = connectionManager.PacketIOManager;

            // Registering these types lets the packet manager parse these message numbers into
            // typed payloads that ReadPacket can test for.
            this.PacketIOManagerInternal.AddPacketPayloadType<DisconnectPayload>( DisconnectPayload.PacketType );
            this.PacketIOManagerInternal.AddPacketPayloadType<ServiceAcceptPayload>( ServiceAcceptPayload.PacketType );
            this.PacketIOManagerInternal.AddPacketPayloadType<KeyExchangeInitializationPayload>( KeyExchangeInitializationPayload.PacketType );
            this.PacketIOManagerInternal.AddPacketPayloadType<NewKeysPayload>( NewKeysPayload.PacketType );
            this.PacketIOManagerInternal.AddPacketPayloadType<KeyExchangeDHReplyPayload>( KeyExchangeDHReplyPayload.PacketType );
            // As both receiver and sender, this object handles the framing, encryption and MAC of
            // every packet.
            this.PacketIOManagerInternal.AddPacketReceiver( this );
            this.PacketIOManagerInternal.AddPacketSender( this );
        }

        public event DisconnectedEventHandler Disconnected;

        #region public properties

        /// <summary>
        /// Null because no protocol sits below the transport layer.
        /// </summary>
        public object LowerProtocol
        {
            get { return null; }
        }

        public SSHPublicKeyAlgorithmFactory PublicKeyAlgorithmFactory
        {
            get { return this.PublicKeyAlgorithmFactoryInternal; }
        }

        public string ServerSSHIdentificationString
        {
            get { return this.ServerSSHIdentificationStringInternal; }
        }

        /// <summary>
        /// Exposed so the code that stages the server-to-client keys takes the same lock
        /// InstallNewKeysServerToClient reads them under.
        /// </summary>
        public object NewKeysLock
        {
            get { return this.NewKeysLockInternal; }
        }

        public ISSHEncryptionAlgorithm NewEncryptionAlgorithmServerToClient
        {
            get { return this.NewEncryptionAlgorithmServerToClientInternal; }
            set { this.NewEncryptionAlgorithmServerToClientInternal = value; }
        }

        public ISSHDataIntegrityAlgorithm NewDataIntegrityAlgorithmServerToClient
        {
            get { return this.NewDataIntegrityAlgorithmServerToClientInternal; }
            set { this.NewDataIntegrityAlgorithmServerToClientInternal = value; }
        }

        public ISSHCompressionAlgorithm NewCompressionAlgorithmServerToClient
        {
            get { return this.NewCompressionAlgorithmServerToClientInternal; }
            set { this.NewCompressionAlgorithmServerToClientInternal = value; }
        }

        public byte[] NewEncryptionIVServerToClient
        {
            get { return this.NewEncryptionIVServerToClientInternal; }
            set { this.NewEncryptionIVServerToClientInternal = value; }
        }

        public byte[] NewEncryptionKeyServerToClient
        {
            get { return this.NewEncryptionKeyServerToClientInternal; }
            set { this.NewEncryptionKeyServerToClientInternal = value; }
        }

        public byte[] NewIntegrityKeyServerToClient
        {
            get { return this.NewIntegrityKeyServerToClientInternal; }
            set { this.NewIntegrityKeyServerToClientInternal = value; }
        }

        /// <summary>
        /// Set once the server-to-client values above are staged (or the exchange failed).
        /// </summary>
        public EventWaitHandle NewKeysReceivedEvent
        {
            get { return this.NewKeysReceivedEventInternal; }
        }

        /// <summary>
        /// Set once the server's NEWKEYS has arrived and the staged keys are in use.
        /// </summary>
        public WaitHandle NewKeysInstalledEvent
        {
            get { return this.NewKeysInstalledEventInternal; }
        }

        /// <summary>
        /// The SSH_MSG_DISCONNECT sent when the connection closes; 0 sends none.
        /// </summary>
        public int DisconnectReasonCode
        {
            get { return this.DisconnectReasonCodeInternal; }
            set { this.DisconnectReasonCodeInternal = value; }
        }

        public string DisconnectDescription
        {
            get { return this.DisconnectDescriptionInternal; }
            set { this.DisconnectDescriptionInternal = value; }
        }

        public string DisconnectLanguageTag
        {
            get { return this.DisconnectLanguageTagInternal; }
            set { this.DisconnectLanguageTagInternal = value; }
        }

        #endregion

        #region connection

        /// <summary>
        /// Exchanges the identification strings on the connected streams, then starts the packet
        /// manager with the first key exchange pending.
        /// </summary>
        public void Connect( SSHConnectionManager connectionManager )
        {
            ISSHIOProvider ioProvider = connectionManager.IOProvider;
            // The identification line must end with CR LF on the wire.
            byte[] identification = Encoding.ASCII.GetBytes( ClientSSHIdentificationString + "\r\n" );

            ioProvider.OutputStream.Write( identification, 0, identification.Length );
            ioProvider.OutputStream.Flush();

            // The server may send other lines before its identification (RFC 4253 section 4.2).
            string line;

            // Stops at the first line beginning with SSH-; if the stream ends first, ReadLine
            // throws.
            do
            {
                line = SSHTransportLayerProtocol.ReadLine( ioProvider.InputStream );
            }
            while( !line.StartsWith( "SSH-", StringComparison.Ordinal ) );

            // SSH-1.99- is accepted because such a server also speaks protocol 2.0; a line such as
            // SSH-1.5-x is rejected.
            if( !line.StartsWith( "SSH-2.0-", StringComparison.Ordinal ) && !line.StartsWith( "SSH-1.99-", StringComparison.Ordinal ) )
                throw new SSHException( "The server does not speak SSH 2.0: " + line );

            this.ServerSSHIdentificationStringInternal = line;
            connectionManager.TraceWriter.WriteLine( "SSHTransportLayerProtocol.Connect() server is '{0}'", line );

            // Marked as in progress, with sends blocked, before the reader starts. The server's
            // first KEXINIT is then passed on like any other payload, for KeyExchange to receive,
            // rather than starting an exchange in OnServerKeyExchangeInitialization.
            this.KeyExchangeInProgressInternal = true;
            this.PacketIOManagerInternal.BlockSends();
            connectionManager.StartPacketIOManager();
        }

        /// <summary>
        /// Reads one byte at a time so no byte past the newline is consumed before the packet
        /// manager takes over the stream; every CR is dropped and each byte becomes one char.
        /// </summary>
        private static string ReadLine( Stream stream )
        {
            StringBuilder line = new StringBuilder();
            int value;

            while( ( value = stream.ReadByte() ) != '\n' )
            {
                if( value < 0 )
                    throw new SSHDisconnectedException( "The server closed the connection before identifying itself." );

                if( value != '\r' )
                    line.Append( ( char )value );
            }

            return line.ToString();
        }

        /// <summary>
        /// Blocks until SERVICE_ACCEPT arrives; a reply naming another service throws SSHException.
        /// </summary>
        public void RequestService( string serviceName )
        {
            ServiceRequestPayload request = new ServiceRequestPayload();
            request.ServiceName = serviceName;

            this.PacketIOManagerInternal.SendPayload( request );

            ServiceAcceptPayload accept = this.PacketIOManagerInternal.ReceivePayload<ServiceAcceptPayload>();

            if( accept.ServiceName != serviceName )
                throw new SSHException( "The server accepted service '" + accept.ServiceName + "' instead of '" + serviceName + "'." );
        }

        /// <summary>
        /// Sends the configured DISCONNECT under the current keys and does not wait for any reply.
        /// </summary>
        public void OnDisconnecting()
        {
            if( this.DisconnectReasonCode == 0 )
                return;

            DisconnectPayload payload = new DisconnectPayload();
            payload.ReasonCode = this.DisconnectReasonCode;
            payload.Description = this.DisconnectDescription;
            payload.LanguageTag = this.DisconnectLanguageTag;

            this.PacketIOManagerInternal.SendPayload( payload );
        }

        #endregion

        #region key exchange

        /// <summary>
        /// The client's KEXINIT: the algorithms offered, in order of preference.
        /// </summary>
        public KeyExchangeInitializationPayload CreateClientKeyExchangeInitialization()
        {
            // Builds the ten name lists in KEXINIT order: key exchange, host key, two ciphers, two
            // MACs, two compressions and two languages.
            KeyExchangeInitializationPayload payload = new KeyExchangeInitializationPayload();
            string[] none = new string[] { "none" };

            // A fresh random cookie makes each KEXINIT, and so each exchange hash, distinct.
            RandomNumberGenerator.Fill( payload.Cookie );
            // Only one key exchange, one MAC and no compression are offered, so negotiation can
            // only pick those; the empty language lists are never negotiated.
            payload.NameLists = new string[][]
            {
                new string[] { DiffieHellmanGroup14Sha1.AlgorithmName },
                SSHPublicKeyAlgorithmFactory.Names,
                DefaultSSHEncryptionAlgorithmFactory.Names,
                DefaultSSHEncryptionAlgorithmFactory.Names,
                new string[] { HMacSha1DataIntegrityAlgorithm.AlgorithmName },
                new string[] { HMacSha1DataIntegrityAlgorithm.AlgorithmName },
                none,
                none,
                new string[ 0 ],
                new string[ 0 ]
            };

            return payload;
        }

        /// <summary>
        /// The first client algorithm that the server also lists (RFC 4253 section 7.1).
        /// </summary>
        public static string Negotiate( string[] client, string[] server, string what )
        {
            // Client order wins: client {a, b} against server {c, b} gives b, while client {a}
            // against server {c} throws, as does an empty client list.
            foreach( string name in client )
            {
                if( Array.IndexOf( server, name ) >= 0 )
                    return name;
            }

            throw new SSHKeyExchangeException( string.Format( "No common {0} algorithm: the client offers {1}, the server {2}.", what, SSHNameList.ToString( client ), SSHNameList.ToString( server ) ) );
        }

        /// <summary>
        /// Sends the client's KEXINIT, takes the server's (already received when the server
        /// started the exchange), negotiates the algorithms and runs the Diffie-Hellman exchange.
        /// exchangeHash is the hash H of this exchange.
        /// </summary>
        public void KeyExchange(
          KeyExchangeInitializationPayload serverKeyExchangeInitialization,
          out byte[] sharedSecret,
          out byte[] exchangeHash,
          out ISSHKeyExchangeAlgorithm keyExchangeAlgorithm,
          out ISSHPublicKeyAlgorithm publicKeyAlgorithm,
          out ISSHEncryptionAlgorithm encryptionAlgorithmClientToServer,
          out ISSHEncryptionAlgorithm encryptionAlgorithmServerToClient,
          out ISSHDataIntegrityAlgorithm dataIntegrityAlgorithmClientToServer,
          out ISSHDataIntegrityAlgorithm dataIntegrityAlgorithmServerToClient,
          out ISSHCompressionAlgorithm compressionAlgorithmClientToServer,
          out ISSHCompressionAlgorithm compressionAlgorithmServerToClient )
        {
            // Resetting both events first keeps waiters from seeing the previous exchange's
            // signals.
            this.NewKeysReceivedEventInternal.Reset();
            this.NewKeysInstalledEventInternal.Reset();
            // Sends stay blocked until UseNewKeysClientToServer calls AllowSends.
            this.KeyExchangeInProgressInternal = true;
            this.PacketIOManagerInternal.BlockSends();

            KeyExchangeInitializationPayload client = this.CreateClientKeyExchangeInitialization();
            this.PacketIOManagerInternal.SendPayload( client );

            // A server-started exchange passes in the KEXINIT already read. Otherwise the KEXINIT
            // is awaited here, which works because ReadPacket lets a KEXINIT through while an
            // exchange is in progress.
            KeyExchangeInitializationPayload server = serverKeyExchangeInitialization
              ?? this.PacketIOManagerInternal.ReceivePayload<KeyExchangeInitializationPayload>();

            // Only the first eight lists are negotiated; the two language lists are not.
            string[] names = new string[ 8 ];
            string[] what = new string[] { "key exchange", "host key", "encryption", "encryption", "MAC", "MAC", "compression", "compression" };

            for( int i = 0; i < names.Length; i++ )
                names[ i ] = SSHTransportLayerProtocol.Negotiate( client.NameLists[ i ], server.NameLists[ i ], what[ i ] );

            // Group 14 is the only key exchange offered, so names[0] is not consulted further.
            DiffieHellmanGroup14Sha1 diffieHellman = new DiffieHellmanGroup14Sha1();
            KeyExchangeDHInitPayload init = new KeyExchangeDHInitPayload();
            init.E = diffieHellman.CreateClientValue();

            this.PacketIOManagerInternal.SendPayload( init );

            KeyExchangeDHReplyPayload reply = this.PacketIOManagerInternal.ReceivePayload<KeyExchangeDHReplyPayload>();
            BigInteger secret = diffieHellman.ComputeSharedSecret( reply.F );

            // The exchange hash H covers V_C, V_S, I_C, I_S, K_S, e, f and K in this order; any
            // change in order or encoding makes the server's signature fail to verify.
            MemoryStream hashData = new MemoryStream();
            SSHString.Write( ClientSSHIdentificationString, Encoding.ASCII, hashData );
            SSHString.Write( this.ServerSSHIdentificationStringInternal, Encoding.ASCII, hashData );
            // The KEXINIT payloads are hashed as sent, each wrapped as an SSH string.
            SSHString.Write( client.GetBytes(), hashData );
            SSHString.Write( server.GetBytes(), hashData );
            SSHString.Write( reply.HostKey, hashData );
            SSHMPInt.Write( init.E, hashData );
            SSHMPInt.Write( reply.F, hashData );
            SSHMPInt.Write( secret, hashData );

            using( HashAlgorithm hash = diffieHellman.CreateHash() )
            {
                exchangeHash = hash.ComputeHash( hashData.ToArray() );
            }

            // Not null here, since the negotiated name comes from
            // SSHPublicKeyAlgorithmFactory.Names, both of which Create handles.
            publicKeyAlgorithm = this.PublicKeyAlgorithmFactoryInternal.Create( names[ 1 ] );

            this.ConnectionManagerInternal.TraceWriter.WriteLine( "SSHTransportLayerProtocol.KeyExchange() host key {0} of {1} bits", publicKeyAlgorithm.Name, SSHHostKeyUtils.GetHostKeyLength( publicKeyAlgorithm, reply.HostKey ) );

            // The host key must sign H before the shared secret and algorithms are handed back; on
            // failure this throws instead.
            if( !publicKeyAlgorithm.VerifySignature( reply.HostKey, exchangeHash, reply.Signature ) )
                throw new SSHInvalidSignatureException( "The server's signature of the exchange hash does not verify with its " + names[ 1 ] + " host key." );

            // K is passed on as an mpint, the encoding DeriveKeys hashes.
            MemoryStream secretData = new MemoryStream();
            SSHMPInt.Write( secret, secretData );

            sharedSecret = secretData.ToArray();
            keyExchangeAlgorithm = diffieHellman;
            encryptionAlgorithmClientToServer = this.EncryptionAlgorithmFactoryInternal.Create( names[ 2 ] );
            encryptionAlgorithmServerToClient = this.EncryptionAlgorithmFactoryInternal.Create( names[ 3 ] );
            // HMAC-SHA1 and no compression need no lookup, being the only choices offered.
            dataIntegrityAlgorithmClientToServer = new HMacSha1DataIntegrityAlgorithm();
            dataIntegrityAlgorithmServerToClient = new HMacSha1DataIntegrityAlgorithm();
            compressionAlgorithmClientToServer = new NoneCompressionAlgorithm();
            compressionAlgorithmServerToClient = new NoneCompressionAlgorithm();
        }

        /// <summary>
        /// RFC 4253 section 7.2: HASH( K || H || letter || session_id ), extended by
        /// HASH( K || H || key so far ) to DerivedKeyLength bytes. sharedSecret is K as an mpint.
        /// </summary>
        public void DeriveKeys(
          byte[] sharedSecret,
          byte[] exchangeHash,
          byte[] sessionIdentifier,
          ISSHKeyExchangeAlgorithm keyExchangeAlgorithm,
          out byte[] initialIVClientToServer,
          out byte[] initialIVServerToClient,
          out byte[] encryptionKeyClientToServer,
          out byte[] encryptionKeyServerToClient,
          out byte[] integrityKeyClientToServer,
          out byte[] integrityKeyServerToClient )
        {
            // Six keys for the letters A to F: IVs, then encryption keys, then integrity keys,
            // client-to-server before server-to-client in each pair.
            byte[][] keys = new byte[ 6 ][];

            using( HashAlgorithm hash = ( ( DiffieHellmanGroup14Sha1 )keyExchangeAlgorithm ).CreateHash() )
            {
                for( int i = 0; i < keys.Length; i++ )
                {
                    // 'A' + i gives A for i = 0 up to F for i = 5.
                    List<byte> key = new List<byte>( hash.ComputeHash( SSHTransportLayerProtocol.Concat( sharedSecret, exchangeHash, new byte[] { ( byte )( 'A' + i ) }, sessionIdentifier ) ) );

                    // Each round appends HASH(K || H || key so far); with a 20-byte hash the key
                    // grows 20, 40, 60, 80, so each ends at 80 bytes, past DerivedKeyLength.
                    while( key.Count < DerivedKeyLength )
                        key.AddRange( hash.ComputeHash( SSHTransportLayerProtocol.Concat( sharedSecret, exchangeHash, key.ToArray() ) ) );

                    keys[ i ] = key.ToArray();
                }
            }

            initialIVClientToServer = keys[ 0 ];
            initialIVServerToClient = keys[ 1 ];
            encryptionKeyClientToServer = keys[ 2 ];
            encryptionKeyServerToClient = keys[ 3 ];
            integrityKeyClientToServer = keys[ 4 ];
            integrityKeyServerToClient = keys[ 5 ];
        }

        /// <summary>
        /// Joins the parts end to end in argument order.
        /// </summary>
        private static byte[] Concat( params byte[][] parts )
        {
            MemoryStream stream = new MemoryStream();

            foreach( byte[] part in parts )
                stream.Write( part, 0, part.Length );

            return stream.ToArray();
        }

        /// <summary>
        /// Sends NEWKEYS; the packets after it use the new client-to-server keys, and the messages
        /// held back during the exchange may go again.
        /// </summary>
        public void UseNewKeysClientToServer(
          SSHPacketIOManager packetIOManager,
          byte[] sharedSecret,
          byte[] exchangeHash,
          ISSHKeyExchangeAlgorithm keyExchangeAlgorithm,
          ISSHPublicKeyAlgorithm publicKeyAlgorithm,
          ISSHEncryptionAlgorithm encryptionAlgorithm,
          ISSHDataIntegrityAlgorithm dataIntegrityAlgorithm,
          ISSHCompressionAlgorithm compressionAlgorithm,
          byte[] initialIV,
          byte[] encryptionKey,
          byte[] integrityKey )
        {
            // Staged rather than installed, since NEWKEYS itself must still go out under the old
            // keys; WritePacket swaps these in right after writing it.
            this.PendingEncryptorInternal = SSHTransportLayerProtocol.CreateTransform( encryptionAlgorithm, encryptionKey, initialIV, true );
            this.PendingMacClientToServerInternal = SSHTransportLayerProtocol.CreateMac( dataIntegrityAlgorithm, integrityKey );
            // Cipher block size in bytes with a floor of 8: a 64-bit block gives 8, a 128-bit
            // block 16.
            this.PendingBlockSizeClientToServerInternal = Math.Max( 8, encryptionAlgorithm.EncryptionAlgorithm.BlockSize / 8 );

            packetIOManager.SendPayload( new NewKeysPayload() );
            packetIOManager.AllowSends();
        }

        private static ICryptoTransform CreateTransform( ISSHEncryptionAlgorithm algorithm, byte[] key, byte[] iv, bool encrypt )
        {
            SymmetricAlgorithm cipher = algorithm.EncryptionAlgorithm;
            // Takes the first KeySize/8 bytes of the derived key, for example 32 of 80 for a
            // 256-bit key; the IV likewise takes IVSize/8 bytes, 16 for a 128-bit block.
            byte[] cipherKey = new byte[ cipher.KeySize / 8 ];
            byte[] cipherIV = new byte[ algorithm.IVSize / 8 ];

            Buffer.BlockCopy( key, 0, cipherKey, 0, cipherKey.Length );
            Buffer.BlockCopy( iv, 0, cipherIV, 0, cipherIV.Length );

            // One transform serves every packet until the next NEWKEYS, so its chaining state
            // carries across packet boundaries.
            return encrypt ? cipher.CreateEncryptor( cipherKey, cipherIV ) : cipher.CreateDecryptor( cipherKey, cipherIV );
        }

        private static KeyedHashAlgorithm CreateMac( ISSHDataIntegrityAlgorithm algorithm, byte[] key )
        {
            KeyedHashAlgorithm mac = algorithm.DataIntegrityAlgorithm;
            // The MAC key is as long as the MAC output, 20 bytes for HMAC-SHA1.
            byte[] macKey = new byte[ mac.HashSize / 8 ];

            Buffer.BlockCopy( key, 0, macKey, 0, macKey.Length );
            mac.Key = macKey;

            return mac;
        }

        /// <summary>
        /// On the server's NEWKEYS: waits for the staged server-to-client keys, then uses them
        /// for every packet that follows.
        /// </summary>
        private void InstallNewKeysServerToClient()
        {
            // Runs on the reader thread, which must not read the next packet, already under the
            // new keys, before they are staged; a timeout throws SSHTimeoutException.
            if( !this.NewKeysReceivedEventInternal.WaitOne( this.ConnectionManagerInternal.ReceivePayloadTimeout ) )
                throw new SSHTimeoutException( this.ConnectionManagerInternal.ReceivePayloadTimeout, "SSHTransportLayerProtocol", "the new server keys" );

            lock( this.NewKeysLockInternal )
            {
                // Staging is signalled on failure too, so nulls here mean there is nothing to
                // install.
                if( ( this.NewEncryptionAlgorithmServerToClient == null ) || ( this.NewIntegrityKeyServerToClient == null ) )
                    throw new SSHKeyExchangeException( "The server sent NEWKEYS but the key exchange failed." );

                this.DecryptorInternal = SSHTransportLayerProtocol.CreateTransform( this.NewEncryptionAlgorithmServerToClient, this.NewEncryptionKeyServerToClient, this.NewEncryptionIVServerToClient, false );
                this.MacServerToClientInternal = SSHTransportLayerProtocol.CreateMac( this.NewDataIntegrityAlgorithmServerToClient, this.NewIntegrityKeyServerToClient );
                this.BlockSizeServerToClientInternal = Math.Max( 8, this.NewEncryptionAlgorithmServerToClient.EncryptionAlgorithm.BlockSize / 8 );
            }

            // Cleared only now, so a KEXINIT read during the exchange is never taken as the start
            // of a new one.
            this.KeyExchangeInProgressInternal = false;
            this.NewKeysInstalledEventInternal.Set();
        }

        /// <summary>
        /// A KEXINIT that the server sends outside an exchange starts one on another thread, since
        /// this reader must go on reading its replies.
        /// </summary>
        private void OnServerKeyExchangeInitialization( KeyExchangeInitializationPayload payload )
        {
            // Set on the reader thread before the pool thread runs, so sends stop at once.
            this.KeyExchangeInProgressInternal = true;
            this.PacketIOManagerInternal.BlockSends();

            ThreadPool.QueueUserWorkItem( delegate( object state )
            {
                try
                {
                    // The server's KEXINIT is passed in so KeyExchange does not wait to receive
                    // one.
                    this.ConnectionManagerInternal.KeyExchangeProvider.KeyExchange( payload );
                }
                catch( Exception exception )
                {
                    this.ConnectionManagerInternal.TraceWriter.WriteLine( "SSHTransportLayerProtocol: the key exchange started by the server failed: {0}", exception.Message );
                    // A failure is reported as a local Disconnected event instead of escaping the
                    // pool thread.
                    this.OnDisconnected( false, ( int )SSHDisconnectReason.KeyExchangeFailed, exception.Message, string.Empty );
                }
            } );
        }

        private void OnDisconnected( bool remote, int reasonCode, string description, string languageTag )
        {
            // Copied to a local so a handler removed between the check and the call is not invoked
            // as null.
            DisconnectedEventHandler handler = this.Disconnected;

            if( handler != null )
                handler( remote, reasonCode, description, languageTag );
        }

        #endregion

        #region binary packet protocol

        /// <summary>
        /// Writes packet_length, padding_length, payload, random padding, encrypted, then the MAC
        /// of the sequence number and the clear packet (RFC 4253 section 6).
        /// </summary>
        void ISSHPacketSender.WritePacket( IEnumerator<ISSHPacketSender> enumerator, Stream stream, SSHPacket packet, ref int count )
        {
            byte[] payload = packet.OpaquePayload.GetBytes();
            int blockSize = this.BlockSizeClientToServerInternal;
            // Padding makes length, padding byte and payload a block multiple with at least 4
            // bytes of padding. With block 8, a 20-byte payload gives 8 - 25 % 8 = 7 and 32 bytes
            // in all; a 26-byte payload gives 1, raised to 9, and 40 bytes.
            int paddingLength = blockSize - ( ( 5 + payload.Length ) % blockSize );

            if( paddingLength < 4 )
                paddingLength += blockSize;

            byte[] clear = new byte[ 5 + payload.Length + paddingLength ];
            MemoryStream clearStream = new MemoryStream( clear );

            // packet_length excludes its own 4 bytes: 28 for a 32-byte packet.
            SSHUInt32.Write( clear.Length - 4, clearStream );
            clearStream.WriteByte( ( byte )paddingLength );
            clearStream.Write( payload, 0, payload.Length );
            RandomNumberGenerator.Fill( clear.AsSpan( 5 + payload.Length ) );

            // Every packet sent, NEWKEYS included, takes the next sequence number.
            int sequenceNumber = this.ConnectionManagerInternal.SendSequenceNumberGenerator.Increment();
            // The MAC covers the unencrypted packet; before the first NEWKEYS it is empty.
            byte[] mac = SSHTransportLayerProtocol.ComputeMac( this.MacClientToServerInternal, sequenceNumber, clear, clear.Length );

            // Encrypts in place; the packet is a whole number of blocks, so TransformBlock needs
            // no final block.
            if( this.EncryptorInternal != null )
                this.EncryptorInternal.TransformBlock( clear, 0, clear.Length, clear, 0 );

            stream.Write( clear, 0, clear.Length );
            stream.Write( mac, 0, mac.Length );
            count += clear.Length + mac.Length;

            // Only after NEWKEYS has left under the old keys are the staged client-to-server keys
            // swapped in, so the next packet uses them.
            if( packet.OpaquePayload is NewKeysPayload )
            {
                this.EncryptorInternal = this.PendingEncryptorInternal;
                this.MacClientToServerInternal = this.PendingMacClientToServerInternal;
                this.BlockSizeClientToServerInternal = this.PendingBlockSizeClientToServerInternal;
            }
        }

        private static byte[] ComputeMac( KeyedHashAlgorithm mac, int sequenceNumber, byte[] data, int length )
        {
            // Before the first NEWKEYS there is no MAC, so nothing is appended or read.
            if( mac == null )
                return new byte[ 0 ];

            byte[] sequence = new byte[ 4 ];
            // The sequence number goes first as a 4-byte SSH uint32, then the clear packet.
            SSHUInt32.Write( sequenceNumber, new MemoryStream( sequence ) );

            // Initialize resets the keyed hash, since one object serves every packet in its
            // direction.
            mac.Initialize();
            mac.TransformBlock( sequence, 0, 4, null, 0 );
            mac.TransformFinalBlock( data, 0, length );

            return mac.Hash;
        }

        /// <summary>
        /// Reads, decrypts and checks one packet, hands its payload to the next link, then handles
        /// the transport messages itself: NEWKEYS, a KEXINIT the server starts, DISCONNECT.
        /// </summary>
        void ISSHPacketReceiver.ReadPacket( IEnumerator<ISSHPacketReceiver> enumerator, Stream stream, ref int packetLength, ref SSHPacket packet, ref int count )
        {
            // The first byte is read alone so a stream at its end returns with packet untouched,
            // instead of throwing inside ReadExactly.
            int value = stream.ReadByte();

            if( value < 0 )
                return;

            int blockSize = this.BlockSizeServerToClientInternal;
            // Only the first block is read and decrypted, to learn packet_length before reading
            // the rest.
            byte[] first = new byte[ blockSize ];
            first[ 0 ] = ( byte )value;
            stream.ReadExactly( first, 1, blockSize - 1 );

            if( this.DecryptorInternal != null )
                this.DecryptorInternal.TransformBlock( first, 0, blockSize, first, 0 );

            int dummy = 0;
            // dummy receives the byte count, which is not needed here.
            packetLength = SSHUInt32.Read( new MemoryStream( first ), ref dummy );

            // packet_length plus its own 4 bytes must fill at least one whole block and stay
            // within MaximumPacketLength: with block 16, 28 passes (32 bytes) and 30 fails.
            if( ( packetLength < blockSize - 4 ) || ( packetLength > MaximumPacketLength ) || ( ( packetLength + 4 ) % blockSize != 0 ) )
                throw new SSHException( "Invalid packet length " + packetLength + "." );

            byte[] clear = new byte[ 4 + packetLength ];
            Buffer.BlockCopy( first, 0, clear, 0, blockSize );
            // Reads the rest of the packet after the first block; nothing is read when the packet
            // is one block long.
            stream.ReadExactly( clear, blockSize, clear.Length - blockSize );

            // Skipped for a one-block packet; otherwise the decryptor continues from the state the
            // first block left.
            if( ( this.DecryptorInternal != null ) && ( clear.Length > blockSize ) )
                this.DecryptorInternal.TransformBlock( clear, blockSize, clear.Length - blockSize, clear, blockSize );

            KeyedHashAlgorithm macAlgorithm = this.MacServerToClientInternal;
            // The MAC length follows the current MAC, 0 before the first NEWKEYS.
            byte[] mac = new byte[ ( macAlgorithm == null ) ? 0 : macAlgorithm.HashSize / 8 ];
            stream.ReadExactly( mac, 0, mac.Length );

            // The sequence number is used and then incremented, so the first packet is checked
            // with 0.
            byte[] expected = SSHTransportLayerProtocol.ComputeMac( macAlgorithm, this.ReceiveSequenceNumberInternal++, clear, clear.Length );

            // Compared in fixed time; two empty arrays compare equal when there is no MAC.
            if( !CryptographicOperations.FixedTimeEquals( mac, expected ) )
                throw new SSHException( "The packet's MAC does not verify." );

            count += clear.Length + mac.Length;

            int paddingLength = clear[ 4 ];
            // With packet_length 28 and padding 7, the payload is the 20 bytes from offset 5.
            MemoryStream payloadStream = new MemoryStream( clear, 5, packetLength - paddingLength - 1, false );

            // Later links parse the payload into packet; the transport looks at the result only
            // afterwards.
            if( enumerator.MoveNext() )
                enumerator.Current.ReadPacket( enumerator, payloadStream, ref packetLength, ref packet, ref count );

            // A link may leave packet null, in which case none of the cases below applies.
            SSHPacketPayload payload = ( packet == null ) ? null : packet.OpaquePayload;

            if( payload is NewKeysPayload )
            {
                // Keys are installed before this reader goes on to the next packet, which the
                // server sends under them; nulling packet keeps NEWKEYS from later receivers.
                this.InstallNewKeysServerToClient();
                packet = null;
            }
            else if( ( payload is KeyExchangeInitializationPayload ) && !this.KeyExchangeInProgressInternal )
            {
                // A KEXINIT read during an exchange skips this branch and stays in packet, so
                // KeyExchange receives it.
                this.OnServerKeyExchangeInitialization( ( KeyExchangeInitializationPayload )payload );
                packet = null;
            }
            else if( payload is DisconnectPayload )
            {
                DisconnectPayload disconnect = ( DisconnectPayload )payload;

                // The server's DISCONNECT is reported with remote true and not passed on.
                this.OnDisconnected( true, disconnect.ReasonCode, disconnect.Description, disconnect.LanguageTag );
                packet = null;
            }
        }

        #endregion
    }
}
