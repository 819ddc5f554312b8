using System.Collections.Generic;
using System.IO;

namespace Xceed.SSH.Core
{
    public interface ISSHTraceWriter
    {
        void Write( string format, params object[] args );

        void WriteLine( string format, params object[] args );
    }

    /// <summary>
    /// Reads a packet sequence number without advancing it.
    /// </summary>
    public interface ISSHSequenceNumberGenerator
    {
        int PacketSequenceNumber
        {
            get;
        }
    }

    public interface ISSHUtilityManager
    {
        byte[] EmptyBuffer
        {
            get;
        }
    }

    /// <summary>
    /// The stream pair that an SSHPacketIOManager reads and writes.
    /// </summary>
    public interface ISSHIOManager
    {
        void DoConnect();

        void DoDisconnect();

        /// <summary>
        /// Makes a read blocked on InputStream return.
        /// </summary>
        void ShutdownRead();

        Stream InputStream
        {
            get;
        }

        Stream OutputStream
        {
            get;
        }
    }

    /// <summary>
    /// The byte transport under a connection manager.
    /// </summary>
    public interface ISSHIOProvider
    {
        void DoConnect( SSHConnectionManager connectionManager );

        void DoDisconnect();

        Stream InputStream
        {
            get;
        }

        Stream OutputStream
        {
            get;
        }
    }

    /// <summary>
    /// A link of the inbound chain: it reads what it owns from the stream and calls the next link
    /// through the enumerator. The last link creates the packet.
    /// </summary>
    public interface ISSHPacketReceiver
    {
        void ReadPacket( IEnumerator<ISSHPacketReceiver> enumerator, Stream stream, ref int packetLength, ref SSHPacket packet, ref int count );
    }

    /// <summary>
    /// A link of the outbound chain; the last link writes the packet to the stream.
    /// </summary>
    public interface ISSHPacketSender
    {
        void WritePacket( IEnumerator<ISSHPacketSender> enumerator, Stream stream, SSHPacket packet, ref int count );
    }

    /// <summary>
    /// Creates the protocol layers of a connection.
    /// </summary>
    public interface ISSHProtocolProvider
    {
        T CreateProtocol<T>( SSHConnectionManager connectionManager, object lowerProtocol );
    }

    public interface ISSHKeyExchangeProvider
    {
        /// <summary>
        /// Runs one key exchange; the argument is the server's KEXINIT when the server started it,
        /// null when the client starts it.
        /// </summary>
        void KeyExchange( SSHPacketPayload serverKeyExchangeInitialization );
    }

    public enum SSHDisconnectReason
    {
        HostNotAllowedToConnect = 1,
        ProtocolError = 2,
        KeyExchangeFailed = 3,
        Reserved = 4,
        MacError = 5,
        CompressionError = 6,
        ServiceNotAvailable = 7,
        ProtocolVersionNotSupported = 8,
        HostKeyNotVerifiable = 9,
        ConnectionLost = 10,
        ByApplication = 11,
        TooManyConnections = 12,
        AuthCancelledByUser = 13,
        NoMoreAuthMethodsAvailable = 14,
        IllegalUserName = 15
    }
}
