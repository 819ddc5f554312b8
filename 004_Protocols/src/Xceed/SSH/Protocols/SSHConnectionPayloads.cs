using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// Lifecycle of a channel; a channel only moves to lower values.
    /// </summary>
    public enum SSHConnectionProtocolChannelState
    {
        Disposed = 0,
        Closed = 1,
        EofTransmit = 2,
        EofReceive = 3,
        Opened = 4
    }

    /// <summary>
    /// A payload whose data counts against a channel window, and that can be sent in slices.
    /// </summary>
    public interface ISSHConnectionProtocolChannelWindowDataConsumer
    {
        int ComputeWindowDataConsumption();

        /// <summary>
        /// The bytes of a packet besides its window data.
        /// </summary>
        int GetPacketOverhead();

        /// <summary>
        /// Selects the slice of the data to send; a negative count selects all of it.
        /// </summary>
        void SetDataWindow( int offset, int count );
    }

    /// <summary>
    /// The data of an "exit-status" channel request (RFC 4254 section 6.10).
    /// </summary>
    public class SSHChannelExitStatus
    {
        public int ExitStatus;
    }

    /// <summary>
    /// The data of an "exit-signal" channel request.
    /// </summary>
    public class SSHChannelExitSignal
    {
        public string SignalName;
        public bool CoreDumped;
        public string ErrorMessage;
        public string LanguageTag;
    }

    public class SSHChannelClosedException : SSHException
    {
        public SSHChannelClosedException( SSHConnectionProtocolChannel channel, SSHConnectionProtocolChannelState state )
            : base( string.Format( "Channel {0} is {1}.", channel, state ) )
        {
        }
    }

    public class SSHChannelWindowEmptyException : SSHException
    {
        public SSHChannelWindowEmptyException( SSHConnectionProtocolChannel channel, int consumed, long window )
            : base( string.Format( "Channel {0} received {1} bytes with {2} bytes left in its window.", channel, consumed, window ) )
        {
        }
    }

    /// <summary>
    /// Base of the SSH_MSG_CHANNEL_* messages sent to a recipient channel.
    /// </summary>
    public abstract class ChannelPayload : SSHPacketPayload
    {
        public int RecipientChannel;

        protected override int DoGetCurrentSize()
        {
            return base.DoGetCurrentSize() + SSHUInt32.Size;
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.RecipientChannel = SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHUInt32.Write( this.RecipientChannel, stream );
        }
    }

    /// <summary>
    /// SSH_MSG_CHANNEL_OPEN, which carries the client's channel number.
    /// </summary>
    public class ChannelOpenPayload : SSHPacketPayload
    {
        public const byte PacketType = 90;
        public string ChannelType;
        public int SenderChannel;
        public int InitialWindowSize;
        public int MaximumPacketSize;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.ChannelType = SSHString.Read( stream, Encoding.ASCII, ref count );
            this.SenderChannel = SSHUInt32.Read( stream, ref count );
            this.InitialWindowSize = SSHUInt32.Read( stream, ref count );
            this.MaximumPacketSize = SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHString.Write( this.ChannelType, Encoding.ASCII, stream )
              + SSHUInt32.Write( this.SenderChannel, stream )
              + SSHUInt32.Write( this.InitialWindowSize, stream )
              + SSHUInt32.Write( this.MaximumPacketSize, stream );
        }
    }

    public class ChannelOpenConfirmationPayload : ChannelPayload
    {
        public const byte PacketType = 91;
        public int SenderChannel;
        public long InitialWindowSize;
        public long MaximumPacketSize;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            this.SenderChannel = SSHUInt32.Read( stream, ref count );
            this.InitialWindowSize = ( uint )SSHUInt32.Read( stream, ref count );
            this.MaximumPacketSize = ( uint )SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return base.DoWrite( stream ) + SSHUInt32.Write( this.SenderChannel, stream )
              + SSHUInt32.Write( ( int )this.InitialWindowSize, stream ) + SSHUInt32.Write( ( int )this.MaximumPacketSize, stream );
        }
    }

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
            return base.DoWrite( stream ) + SSHUInt32.Write( this.ReasonCode, stream )
              + SSHString.Write( this.Description, Encoding.UTF8, stream ) + SSHString.Write( this.LanguageTag, Encoding.ASCII, stream );
        }
    }

    public class ChannelWindowAdjustPayload : ChannelPayload
    {
        public const byte PacketType = 93;
        public int BytesToAdd;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            this.BytesToAdd = SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return base.DoWrite( stream ) + SSHUInt32.Write( this.BytesToAdd, stream );
        }
    }

    /// <summary>
    /// Base of SSH_MSG_CHANNEL_DATA: the recipient channel here, the data string in the derived
    /// payload, whose data counts against the channel window.
    /// </summary>
    public abstract class ChannelDataPayloadBase : ChannelPayload, ISSHConnectionProtocolChannelWindowDataConsumer
    {
        public virtual int GetPacketOverhead()
        {
            // Packet length (4), padding length (1), message code (1), recipient channel (4),
            // data length (4)
            return 4 + 1 + 1 + SSHUInt32.Size + SSHUInt32.Size;
        }

        public abstract int ComputeWindowDataConsumption();

        public abstract void SetDataWindow( int offset, int count );
    }

    public class ChannelDataPayload : ChannelDataPayloadBase
    {
        public const byte PacketType = 94;
        public byte[] Data;
        private int m_offset;
        private int m_count = -1;

        public override byte ID
        {
            get { return PacketType; }
        }

        public override int ComputeWindowDataConsumption()
        {
            return ( m_count < 0 ) ? this.Data.Length : m_count;
        }

        public override void SetDataWindow( int offset, int count )
        {
            m_offset = ( count < 0 ) ? 0 : offset;
            m_count = count;
        }

        protected override int DoGetCurrentSize()
        {
            return base.DoGetCurrentSize() + SSHString.GetSize( this.Data, this.ComputeWindowDataConsumption() );
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            SSHString.Read( stream, ref this.Data, ref count );
            this.SetDataWindow( 0, -1 );
        }

        protected override int DoWrite( Stream stream )
        {
            return base.DoWrite( stream ) + SSHString.Write( this.Data, m_offset, this.ComputeWindowDataConsumption(), stream );
        }
    }

    /// <summary>
    /// A channel message with no field besides the recipient channel: SSH_MSG_CHANNEL_EOF, and
    /// with other packet types CLOSE, SUCCESS and FAILURE.
    /// </summary>
    public class ChannelEofPayload : ChannelPayload
    {
        public const byte PacketType = 96;

        public override byte ID
        {
            get { return PacketType; }
        }
    }

    public class ChannelClosePayload : ChannelPayload
    {
        public const byte PacketType = 97;

        public override byte ID
        {
            get { return PacketType; }
        }
    }

    public class ChannelSuccessPayload : ChannelPayload
    {
        public const byte PacketType = 99;

        public override byte ID
        {
            get { return PacketType; }
        }
    }

    public class ChannelFailurePayload : ChannelPayload
    {
        public const byte PacketType = 100;

        public override byte ID
        {
            get { return PacketType; }
        }
    }

    /// <summary>
    /// SSH_MSG_CHANNEL_REQUEST: the request type, want-reply, and the type's fields as raw bytes.
    /// </summary>
    public class ChannelRequestPayload : ChannelPayload
    {
        public const byte PacketType = 98;
        public string RequestType;
        public bool WantReply;
        public byte[] RequestData = new byte[ 0 ];

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            this.RequestType = SSHString.Read( stream, Encoding.ASCII, ref count );
            this.WantReply = SSHBool.Read( stream, ref count );

            MemoryStream rest = new MemoryStream();
            stream.CopyTo( rest );
            this.RequestData = rest.ToArray();
            count += this.RequestData.Length;
        }

        protected override int DoWrite( Stream stream )
        {
            int count = base.DoWrite( stream ) + SSHString.Write( this.RequestType, Encoding.ASCII, stream ) + SSHBool.Write( this.WantReply, stream );

            stream.Write( this.RequestData, 0, this.RequestData.Length );

            return count + this.RequestData.Length;
        }
    }
}
