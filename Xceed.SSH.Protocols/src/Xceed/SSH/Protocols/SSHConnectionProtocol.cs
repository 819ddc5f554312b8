/*
 * Client side of the SSH connection protocol, wired into the packet I/O manager in two ways: the
 * constructor registers the channel payload types and adds this object as a packet receiver.
 * Outbound methods send a channel message and then block on ReceiveChannelReply for the reply
 * addressed to the local channel number. Inbound, ReadPacket runs after the rest of the receiver
 * chain. It hands window adjust, EOF, close and request messages to the matching channel in
 * ChannelsInternal, then sets the packet to null. ChannelsInternal is read and written only under
 * a lock on itself.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// The SSH connection protocol (RFC 4254): opens session channels, starts subsystems, and
    /// sends EOF and close. As a link of the inbound chain, it applies the window adjustments,
    /// EOF, close and exit requests that the server sends on its channels.
    /// </summary>
    public class SSHConnectionProtocol : ISSHProtocol, ISSHPacketReceiver
    {
        protected SSHConnectionManager ConnectionManagerInternal;
        protected object LowerProtocolInternal;
        /// <summary>
        /// Keyed by the local (sender) channel number, which the server puts in its channel
        /// messages as the recipient channel.
        /// </summary>
        protected Dictionary<int, SSHConnectionProtocolChannel> ChannelsInternal = new Dictionary<int, SSHConnectionProtocolChannel>();

        /// <summary>
        /// Packet size cap used for OpenSSH servers by OverrideChannelParameters.
        /// </summary>
        public const int OpenSSHMaximumPacketSize = 32768;

        /// <summary>
        /// Next local channel number. Interlocked.Increment minus one hands out 0, 1, 2 and so on,
        /// with no duplicates even across threads.
        /// </summary>
        private int m_nextChannel;

        public SSHConnectionProtocol( SSHConnectionManager connectionManager, object lowerProtocol )
        {
            this.ConnectionManagerInternal = connectionManager;
            this.LowerProtocolInternal = lowerProtocol;

            SSHPacketIOManager packetIOManager = connectionManager.PacketIOManager;
            packetIOManager.AddPacketPayloadType<ChannelOpenConfirmationPayload>( ChannelOpenConfirmationPayload.PacketType );
            packetIOManager.AddPacketPayloadType<ChannelOpenFailurePayload>( ChannelOpenFailurePayload.PacketType );
            packetIOManager.AddPacketPayloadType<ChannelWindowAdjustPayload>( ChannelWindowAdjustPayload.PacketType );
            packetIOManager.AddPacketPayloadType<ChannelDataPayload>( ChannelDataPayload.PacketType );
            packetIOManager.AddPacketPayloadType<ChannelEofPayload>( ChannelEofPayload.PacketType );
            packetIOManager.AddPacketPayloadType<ChannelClosePayload>( ChannelClosePayload.PacketType );
            packetIOManager.AddPacketPayloadType<ChannelRequestPayload>( ChannelRequestPayload.PacketType );
            packetIOManager.AddPacketPayloadType<ChannelSuccessPayload>( ChannelSuccessPayload.PacketType );
            packetIOManager.AddPacketPayloadType<ChannelFailurePayload>( ChannelFailurePayload.PacketType );
            // Puts this object into the inbound receiver chain; see ReadPacket.
            packetIOManager.AddPacketReceiver( this );
        }

        public SSHConnectionManager ConnectionManager
        {
            get { return this.ConnectionManagerInternal; }
        }

        public object LowerProtocol
        {
            get { return this.LowerProtocolInternal; }
        }

        public void OnDisconnecting()
        {
        }

        /// <summary>
        /// Lowers the channel parameters to what this client and the server take: a data packet
        /// must fit in one transport packet, and OpenSSH servers get their own session packet size,
        /// since larger packets make them start a key exchange far more often.
        /// </summary>
        public static void OverrideChannelParameters( ref int localWindowInitialSize, ref int maximumReceivePacketSize, string serverIdentification, ISSHTraceWriter traceWriter )
        {
            // For example, an identification containing "OpenSSH" caps the size at 32768. Any
            // other identification caps it at MaximumPacketLength minus 1024, leaving room in the
            // transport packet for everything besides the data.
            int largest = ( serverIdentification.Contains( "OpenSSH" ) ) ? OpenSSHMaximumPacketSize : SSHTransportLayerProtocol.MaximumPacketLength - 1024;

            // The size is only ever lowered. A value already at or below the cap is kept, so 16384
            // stays 16384.
            if( maximumReceivePacketSize > largest )
            {
                traceWriter.WriteLine( "SSHConnectionProtocol.OverrideChannelParameters() maximum packet size for '{0}' lowered from {1} to {2}", serverIdentification, maximumReceivePacketSize, largest );
                maximumReceivePacketSize = largest;
            }
        }

        public SSHConnectionProtocolChannel OpenInteractiveSessionChannel( int localWindowInitialSize, int localWindowAdjustmentThreshold, int localWindowTargetSize, int maximumReceivePacketSize )
        {
            SSHPacketIOManager packetIOManager = this.ConnectionManagerInternal.PacketIOManager;
            ChannelOpenPayload open = new ChannelOpenPayload();

            open.ChannelType = "session";
            // Local channel number, which is also the key the channel is stored under.
            open.SenderChannel = Interlocked.Increment( ref m_nextChannel ) - 1;
            open.InitialWindowSize = localWindowInitialSize;
            open.MaximumPacketSize = maximumReceivePacketSize;

            packetIOManager.SendPayload( open );

            // Waits only for a confirmation or a failure addressed to this local channel, so
            // replies meant for other channels are left alone.
            SSHPacketPayload reply = this.ReceiveChannelReply( open.SenderChannel, typeof( ChannelOpenConfirmationPayload ), typeof( ChannelOpenFailurePayload ) );
            ChannelOpenConfirmationPayload confirmation = reply as ChannelOpenConfirmationPayload;

            // Any reply other than a confirmation is treated as the open failure.
            if( confirmation == null )
                throw new SSHException( "The server refused to open a session channel: " + ( ( ChannelOpenFailurePayload )reply ).Description );

            // The remote window and packet size come from the server's confirmation, and the local
            // ones from the arguments. The server's own channel number becomes the recipient of
            // outgoing messages.
            SSHConnectionProtocolChannel channel = new SSHConnectionProtocolChannel( this, open.SenderChannel, confirmation.SenderChannel,
              confirmation.InitialWindowSize, localWindowInitialSize, confirmation.MaximumPacketSize, localWindowTargetSize, localWindowAdjustmentThreshold );

            // The channel is registered only once the server has confirmed it, and ReadPacket can
            // find it only from this point on.
            lock( this.ChannelsInternal )
            {
                this.ChannelsInternal[ open.SenderChannel ] = channel;
            }

            return channel;
        }

        public void StartSubsystem( SSHConnectionProtocolChannel channel, string subsystem )
        {
            ChannelRequestPayload request = new ChannelRequestPayload();
            MemoryStream data = new MemoryStream();

            // The subsystem name is this request type's only field.
            SSHString.Write( subsystem, Encoding.ASCII, data );
            request.RecipientChannel = channel.RecipientChannel;
            request.RequestType = "subsystem";
            // With want-reply TRUE, the server answers with success or failure, which is what the
            // reply check below waits for.
            request.WantReply = true;
            request.RequestData = data.ToArray();

            this.ConnectionManagerInternal.PacketIOManager.SendPayload( request );

            // The reply is matched on the local channel number, because that is the number the
            // server addresses its replies to.
            if( this.ReceiveChannelReply( channel.SenderChannel, typeof( ChannelSuccessPayload ), typeof( ChannelFailurePayload ) ) is ChannelFailurePayload )
                throw new SSHException( "The server refused to start subsystem '" + subsystem + "'." );
        }

        public void SignalChannelEof( SSHConnectionProtocolChannel channel )
        {
            ChannelEofPayload eof = new ChannelEofPayload();
            eof.RecipientChannel = channel.RecipientChannel;

            channel.SendPayload( this.ConnectionManagerInternal.PacketIOManager, eof, true );
            // The channel records that EOF has gone out only after the send has returned.
            channel.OnEofSent();
        }

        /// <summary>
        /// Sends SSH_MSG_CHANNEL_CLOSE and waits for the server's.
        /// </summary>
        public void CloseChannel( SSHConnectionProtocolChannel channel )
        {
            // A null channel is a no-op.
            if( channel == null )
                return;

            // The handler subscribed below sets this event when the channel raises ChannelClosed.
            using( ManualResetEvent closed = new ManualResetEvent( false ) )
            {
                EventHandler onClosed = delegate( object sender, EventArgs e ) { closed.Set(); };
                ChannelClosePayload close = new ChannelClosePayload();

                close.RecipientChannel = channel.RecipientChannel;
                // Subscribing before sending ensures that a close arriving right after the send is
                // not missed.
                channel.ChannelClosed += onClosed;

                try
                {
                    // For a channel that is already closed, the event is set at once so the wait
                    // below returns immediately instead of waiting for a close that already came.
                    if( channel.State == SSHConnectionProtocolChannelState.Closed )
                        closed.Set();

                    channel.SendPayload( this.ConnectionManagerInternal.PacketIOManager, close, true );

                    // Waits at most ReceivePayloadTimeout. If the server never answers the close,
                    // this throws SSHTimeoutException.
                    if( !closed.WaitOne( this.ConnectionManagerInternal.ReceivePayloadTimeout ) )
                        throw new SSHTimeoutException( this.ConnectionManagerInternal.ReceivePayloadTimeout, "SSHConnectionProtocol.CloseChannel()", typeof( ChannelClosePayload ).Name );
                }
                finally
                {
                    // Runs on every exit, timeout included. The channel leaves the table, so later
                    // messages for it are dropped by ReadPacket.
                    channel.ChannelClosed -= onClosed;

                    lock( this.ChannelsInternal )
                    {
                        this.ChannelsInternal.Remove( channel.SenderChannel );
                    }
                }
            }
        }

        private SSHPacketPayload ReceiveChannelReply( int channel, params Type[] payloadTypes )
        {
            // The predicate casts each candidate to ChannelPayload, so every type passed here must
            // derive from it. Only payloads whose recipient channel equals the given local number
            // match.
            return this.ConnectionManagerInternal.PacketIOManager.ReceivePayload( payload => ( ( ChannelPayload )payload ).RecipientChannel == channel, payloadTypes );
        }

        void ISSHPacketReceiver.ReadPacket( IEnumerator<ISSHPacketReceiver> enumerator, Stream stream, ref int packetLength, ref SSHPacket packet, ref int count )
        {
            // The rest of the chain reads the packet first; this receiver then inspects whatever
            // packet comes back.
            if( enumerator.MoveNext() )
                enumerator.Current.ReadPacket( enumerator, stream, ref packetLength, ref packet, ref count );

            ChannelPayload payload = ( packet == null ) ? null : packet.OpaquePayload as ChannelPayload;

            // Non-channel messages, and the replies that callers wait for through
            // ReceiveChannelReply, are left in place untouched.
            if( ( payload == null ) || ( payload is ChannelOpenConfirmationPayload ) || ( payload is ChannelOpenFailurePayload )
              || ( payload is ChannelSuccessPayload ) || ( payload is ChannelFailurePayload ) )
                return;

            SSHConnectionProtocolChannel channel;

            lock( this.ChannelsInternal )
            {
                this.ChannelsInternal.TryGetValue( payload.RecipientChannel, out channel );
            }

            // Of the remaining messages, window adjust, EOF, close and requests are consumed here.
            // Channel data and any other type fall past every branch and stay in the packet.
            if( channel == null )
            {
                // The channel is gone: what is left for it has no reader.
                packet = null;
            }
            else if( payload is ChannelWindowAdjustPayload )
            {
                channel.OnWindowAdjustReceived( ( ChannelWindowAdjustPayload )payload );
                packet = null;
            }
            else if( payload is ChannelEofPayload )
            {
                channel.OnEofReceived( ( ChannelEofPayload )payload );
                packet = null;
            }
            else if( payload is ChannelClosePayload )
            {
                channel.OnClosed();
                packet = null;
            }
            else if( payload is ChannelRequestPayload )
            {
                // Every channel request is consumed here; OnChannelRequest keeps only exit-status
                // and exit-signal.
                SSHConnectionProtocol.OnChannelRequest( channel, ( ChannelRequestPayload )payload );
                packet = null;
            }
        }

        /// <summary>
        /// Keeps the exit status or signal of the channel's command (RFC 4254 section 6.10).
        /// </summary>
        private static void OnChannelRequest( SSHConnectionProtocolChannel channel, ChannelRequestPayload request )
        {
            // The request's raw fields are read from a read-only stream over RequestData. The
            // count variable is needed only because the readers take one.
            MemoryStream data = new MemoryStream( request.RequestData, false );
            int count = 0;

            // Any other request type leaves the channel unchanged.
            if( request.RequestType == "exit-status" )
            {
                SSHChannelExitStatus status = new SSHChannelExitStatus();
                status.ExitStatus = SSHUInt32.Read( data, ref count );
                channel.ChannelExitStatus = status;
            }
            else if( request.RequestType == "exit-signal" )
            {
                SSHChannelExitSignal signal = new SSHChannelExitSignal();
                // The fields come in wire order: the signal name without its "SIG" prefix, the
                // core-dumped flag, a UTF-8 message and a language tag.
                signal.SignalName = SSHString.Read( data, Encoding.ASCII, ref count );
                signal.CoreDumped = SSHBool.Read( data, ref count );
                signal.ErrorMessage = SSHString.Read( data, Encoding.UTF8, ref count );
                signal.LanguageTag = SSHString.Read( data, Encoding.ASCII, ref count );
                channel.ChannelExitSignal = signal;
            }
        }
    }
}
