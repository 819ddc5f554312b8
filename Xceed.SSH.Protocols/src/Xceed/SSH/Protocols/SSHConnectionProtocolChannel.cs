using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class SSHConnectionProtocolChannel : ISSHPacketSender, ISSHPacketReceiver, IDisposable
    {
        #region public fields

        public const long MaxWindowSize = UInt32.MaxValue; // the effective maximum because we decrement the window during transmit and therefore must store a negative value
        public const long DefaultTargetWindowSize = Int32.MaxValue; // the effective maximum because we decrement the window during transmit and therefore must store a negative value
        public const long DefaultWindowSizeAdjustThreshold = DefaultTargetWindowSize/2; // adjust when we are half way through the window
        public const int MinimumRemotePacketLength = 1024;

        #endregion

        #region private fields
        private object m_lock;
        #endregion

        #region protected fields

        protected SSHConnectionProtocol ConnectionProtocolInternal;

        protected ISSHTraceWriter TraceWriterInternal;
        
        protected int RecipientChannelInternal;
        protected int SenderChannelInternal;
        protected long InitialRemoteWindowSizeInternal;
        protected long CurrentMaximumRemotePacketLengthInternal;
        protected long MaximumRemotePacketLengthInternal;

        protected long CurrentRemoteWindowSizeInternal;
        protected long CurrentLocalWindowSizeInternal;
        protected long LocalWindowAdjustThresholdInternal;
        protected long LocalWindowTargetSizeInternal;

        protected SSHConnectionProtocolChannelState StateInternal;
        protected SSHChannelExitStatus ChannelExitStatusInternal;
        protected SSHChannelExitSignal ChannelExitSignalInternal;

        protected EventWaitHandle RemoteWindowAdjustedInternal;
        #endregion

        #region class methods
        public SSHConnectionProtocolChannel(SSHConnectionProtocol connectionProtocol, int senderChannel, int recipientChannel, long initialRemoteWindowSize, long initialLocalWindowSize, long maximumRemotePacketLength)
            : this(connectionProtocol, senderChannel, recipientChannel, initialRemoteWindowSize, initialLocalWindowSize, maximumRemotePacketLength, MaxWindowSize, DefaultWindowSizeAdjustThreshold)
        {
        }

        public SSHConnectionProtocolChannel(SSHConnectionProtocol connectionProtocol, int senderChannel, int recipientChannel, long initialRemoteWindowSize, long initialLocalWindowSize, long maximumRemotePacketLength, long localWindowTargetSize, long localWindowAdjustThreshold)
        {
            if (connectionProtocol == null)
                throw new ArgumentNullException("connectionProtocol");

            if (initialRemoteWindowSize > MaxWindowSize)
                throw new ArgumentOutOfRangeException("initialRemoteWindowSize > UInt32.MaxValue");

            if (maximumRemotePacketLength > MaxWindowSize)
                throw new ArgumentOutOfRangeException("maximumRemotePacketLength > UInt32.MaxValue");

            initialLocalWindowSize = Math.Min(initialLocalWindowSize, MaxWindowSize);
            localWindowTargetSize = Math.Min(localWindowTargetSize, MaxWindowSize);

            if (localWindowAdjustThreshold > localWindowTargetSize)
            {
                localWindowAdjustThreshold = localWindowTargetSize / 2;
            }

            m_lock = new object();

            this.ConnectionProtocolInternal = connectionProtocol;
            this.TraceWriterInternal = connectionProtocol.ConnectionManager.TraceWriter;

            this.SenderChannelInternal = senderChannel;
            this.RecipientChannelInternal = recipientChannel;
            this.InitialRemoteWindowSizeInternal = initialRemoteWindowSize;
            this.CurrentRemoteWindowSizeInternal = initialRemoteWindowSize;
            this.MaximumRemotePacketLengthInternal = maximumRemotePacketLength;
            this.CurrentMaximumRemotePacketLengthInternal = maximumRemotePacketLength;

            this.CurrentLocalWindowSizeInternal = initialLocalWindowSize;
            this.LocalWindowAdjustThresholdInternal = localWindowAdjustThreshold;
            this.LocalWindowTargetSizeInternal = localWindowTargetSize;

            this.RemoteWindowAdjustedInternal = new ManualResetEvent(true);
            this.StateInternal = SSHConnectionProtocolChannelState.Opened;

            this.ProcessLocalWindow(0);
        }

        ~SSHConnectionProtocolChannel()
        {
            this.Dispose( false );
        }

        public void Dispose()
        {
            this.Dispose( true );
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose( bool explicitDispose )
        {
            if (explicitDispose)
            {
                if (this.RemoteWindowAdjustedInternal != null)
                {
                    try
                    {
                        this.RemoteWindowAdjustedInternal.Close();
                    }
                    catch
                    {
                    }
                }
            }

            this.RemoteWindowAdjustedInternal = null;
        }
        #endregion

        #region public properties

        public int RecipientChannel
        {
            get { return this.RecipientChannelInternal; }
        }

        public int SenderChannel
        {
            get { return this.SenderChannelInternal; }
        }

        public long InitialRemoteWindowSize
        {
            get { return this.InitialRemoteWindowSizeInternal; }
        }

        public long CurrentRemoteWindowSize
        {
            get
            {
                lock( m_lock )
                {
                    return this.CurrentRemoteWindowSizeInternal;
                }
            }
        }

        public int CurrentRemoteWindowSizeClamped
        {
            get
            {
                long remaining;

                lock( m_lock )
                {
                    remaining = this.CurrentRemoteWindowSizeInternal;
                }

                if( remaining < Int32.MaxValue )
                    return (int)remaining;
                else
                    return Int32.MaxValue;
            }
        }

        public long MaximumRemotePacketLength
        {
            get
            {
                return this.CurrentMaximumRemotePacketLengthInternal;
            }
            set
            {
                if (value == 0)
                    value = this.MaximumRemotePacketLengthInternal;

                if (value <= MinimumRemotePacketLength)
                    throw new ArgumentOutOfRangeException("MaximumRemotePacketLength cannot be smaller than " + MinimumRemotePacketLength);

                if (value > this.MaximumRemotePacketLengthInternal)
                    value = this.MaximumRemotePacketLengthInternal;

                this.CurrentMaximumRemotePacketLengthInternal = value;
            }

        }

        public long CurrentLocalWindowSize
        {
            get { return this.CurrentLocalWindowSizeInternal; }
            set { this.CurrentLocalWindowSizeInternal = value; }
        }

        public SSHConnectionProtocolChannelState State
        {
            get
            {
                lock ( m_lock )
                {
                    return this.StateInternal;
                }
            }
            set
            {
                lock( m_lock )
                {
                    if( value < this.StateInternal )
                    {
                        this.StateInternal = value;
                    }
                }
            }
        }

        public bool CanTransmit
        {
            get
            {
                SSHConnectionProtocolChannelState protocolState = this.State;
                
                return( ( protocolState > SSHConnectionProtocolChannelState.Closed )
                    && ( protocolState != SSHConnectionProtocolChannelState.EofTransmit ) );
            }
        }

        public bool CanReceive
        {
            get
            {
                SSHConnectionProtocolChannelState protocolState = this.State;
                
                return( ( protocolState > SSHConnectionProtocolChannelState.Closed )
                    && ( protocolState != SSHConnectionProtocolChannelState.EofReceive ) );
            }
        }

        public SSHChannelExitStatus ChannelExitStatus
        {
            get { return this.ChannelExitStatusInternal; }
            set { this.ChannelExitStatusInternal = value; }
        }

        public SSHChannelExitSignal ChannelExitSignal
        {
            get { return this.ChannelExitSignalInternal; }
            set { this.ChannelExitSignalInternal = value; }
        }


        #endregion

        #region public events

        public event EventHandler ChannelClosed;

        #endregion

        #region public methods

        public bool OnWindowAdjustReceived( ChannelWindowAdjustPayload payload )
        {
            long remoteWindow;

            return this.OnWindowAdjustReceived( payload, out remoteWindow );
        }

        public bool OnWindowAdjustReceived( ChannelWindowAdjustPayload payload, out long remoteWindowSize )
        {
            remoteWindowSize = this.AddToRemoteWindow( payload.BytesToAdd );

            return true;
        }

        public void OnEofSent()
        {
            this.State = SSHConnectionProtocolChannelState.EofTransmit;
        }

        public bool OnEofReceived( ChannelEofPayload payload )
        {
            this.State = SSHConnectionProtocolChannelState.EofReceive;

            return true;
        }

        public bool OnClosed()
        {
            bool generateCloseEvent;

            lock( m_lock )
            {
                SSHConnectionProtocolChannelState oldState = this.StateInternal;

                this.StateInternal = SSHConnectionProtocolChannelState.Closed;
                generateCloseEvent = ( oldState != SSHConnectionProtocolChannelState.Closed );
            }

            if( generateCloseEvent )
            {
                if( this.ChannelClosed != null )
                {
                    this.ChannelClosed( this, new EventArgs() );
                }

                lock( m_lock )
                {
                    // set this to release any blocked functions that are waiting for the remote window to clear
                    // it may seem backwards that the remote window adj flag is set when we get closed, but really close is just another flavour of window adjust.
                    this.RemoteWindowAdjustedInternal.Set();
                }
            }

            return generateCloseEvent;
        }

        public long AddToRemoteWindow( int numBytes )
        {
            UInt32 unsignedNumBytes = (UInt32)numBytes;

            lock( m_lock )
            {
                this.CurrentRemoteWindowSizeInternal += unsignedNumBytes;
                this.RemoteWindowAdjustedInternal.Set();

                return this.CurrentRemoteWindowSizeInternal;
            }
        }

        public bool SubtractFromRemoteWindow( int numBytes )
        {
            long currentWindow;

            return this.SubtractFromRemoteWindow( numBytes, out currentWindow );
        }

        public bool SubtractFromRemoteWindow( int numBytes, out long currentRemoteWindowSize )
        {
            bool successful = false;
            UInt32 unsignedNumBytes = (UInt32)numBytes;

            lock( m_lock )
            {
                long newRemoteWindowSize = this.CurrentRemoteWindowSizeInternal - unsignedNumBytes;
                this.TraceWriterInternal.WriteLine("SubtractFromRemoteWindow( {1} ) for {0}. Window now {2} bytes", this.RecipientChannelInternal, numBytes, newRemoteWindowSize);

                if( newRemoteWindowSize < 0 )
                {
                    this.RemoteWindowAdjustedInternal.Reset();

                    successful = false;
                }
                else
                {
                    this.CurrentRemoteWindowSizeInternal = newRemoteWindowSize;

                    successful = true;
                }

                currentRemoteWindowSize = this.CurrentRemoteWindowSizeInternal;
            }

            return successful;
        }

        public long AddToLocalWindow( int numBytes )
        {
            UInt32 unsignedNumBytes = (UInt32)numBytes;

            lock( m_lock )
            {
                this.CurrentLocalWindowSizeInternal += unsignedNumBytes;

                return this.CurrentLocalWindowSizeInternal;
            }
        }

        public bool SubtractFromLocalWindow( int numBytes, out long windowAdjustmentBytes, out long currentLocalWindowSize )
        {
            bool successful;
            UInt32 unsignedNumBytes = (UInt32)numBytes;

            lock( m_lock )
            {
                long newLocalWindowSize = this.CurrentLocalWindowSizeInternal - unsignedNumBytes;

                if( newLocalWindowSize <= this.LocalWindowAdjustThresholdInternal)
                    windowAdjustmentBytes = this.LocalWindowTargetSizeInternal - newLocalWindowSize;
                else
                    windowAdjustmentBytes = 0;
                
                if( newLocalWindowSize >= 0 || numBytes == 0 )
                {
                    this.CurrentLocalWindowSizeInternal = newLocalWindowSize;

                    successful = true;
                }
                else
                    successful = false;

                currentLocalWindowSize = this.CurrentLocalWindowSizeInternal;
            }

            return successful;
        }

        public long ComputeLocalWindowAdjustmentBytes()
        {
            long windowAdjustmentBytes, currentLocalWindowSize;
            
            this.SubtractFromLocalWindow( 0, out windowAdjustmentBytes, out currentLocalWindowSize );

            return windowAdjustmentBytes;
        }

        //---------------------------------------------------------------------
        public int SendPayload(SSHPacketIOManager packetIOManager, SSHPacketPayload payload, bool trace)
        {
            ISSHConnectionProtocolChannelWindowDataConsumer windowDataConsumer;

            windowDataConsumer = payload as ISSHConnectionProtocolChannelWindowDataConsumer;

            if (windowDataConsumer != null)
            {
                int totalWindowDataConsumption = windowDataConsumer.ComputeWindowDataConsumption();
                int packetOverhead = windowDataConsumer.GetPacketOverhead();
                // maximum number of bytes to consume in current packet
                int currPacketMaxBytes = totalWindowDataConsumption + packetOverhead;


                long remoteWindow = this.CurrentRemoteWindowSizeClamped;
                long remotePacketLength = this.MaximumRemotePacketLength;

                // maximum number of bytes to consume in a packet
                long maxPacketBytes = remoteWindow + packetOverhead;

                if (maxPacketBytes > remotePacketLength)
                    maxPacketBytes = remotePacketLength;
                
                // while packet will fit within the limits, just send it
                if (currPacketMaxBytes <= maxPacketBytes)
                {
                    // make sure the WindowDataConsumer is at the start
                    windowDataConsumer.SetDataWindow(0, -1);

                    this.ProcessPayloadForTransmit(payload, totalWindowDataConsumption);

                    return packetIOManager.SendPayload(payload, trace);
                }
                else // need to packetize it into chunks of remoteWindow size
                {
                    UInt32 numBytesSent = 0;
                    int winStart = 0;
                    int bytesLeft = totalWindowDataConsumption;
                    int segmentNum = 1;

                    long val = maxPacketBytes - packetOverhead;
                    int maxPacketDataBytes = val <= DefaultTargetWindowSize ? (int)val : Int32.MaxValue;

                    val = remotePacketLength - packetOverhead;
                    int maxSegmentDataBytes = val <= DefaultTargetWindowSize ? (int)val : Int32.MaxValue;
                    

#if DEBUG
                    this.TraceWriterInternal.WriteLine( "SSHConnectionProtocolChannel.SendPayload() fragmenting {0} ({1} bytes) into {2} byte packets.", (SSHConstants.PacketID)payload.ID, totalWindowDataConsumption, maxPacketDataBytes );
#endif

                    do
                    {
                        int currPacketDataLength = (bytesLeft <= maxPacketDataBytes) ? bytesLeft : maxPacketDataBytes;

                        // window view
                        windowDataConsumer.SetDataWindow(winStart, currPacketDataLength);

                        this.TraceWriterInternal.WriteLine( "SSHConnectionProtocolChannel.SendPayload() sends {0} segment {1}. {3}:{4} of {2}", 
                            (SSHConstants.PacketID)payload.ID, segmentNum, totalWindowDataConsumption, winStart, currPacketDataLength);

                        this.ProcessPayloadForTransmit(payload, windowDataConsumer);

                        numBytesSent += (UInt32)packetIOManager.SendPayload(payload, trace);
                        
                        winStart += currPacketDataLength;
                        
                        bytesLeft -= currPacketDataLength;

                        ++segmentNum;



                        remoteWindow = this.CurrentRemoteWindowSizeClamped;
                        
                        maxPacketDataBytes = ( maxSegmentDataBytes <= remoteWindow ) || ( remoteWindow == 0 ) 
                                ? maxSegmentDataBytes 
                                : (int) remoteWindow;

                    }
                    while (bytesLeft > 0);

                    return(int)numBytesSent;
                }
            }

            return packetIOManager.SendPayload(payload, trace);
        }
        //---------------------------------------------------------------------

        #endregion

        #region ISSHPacketSender Members

        void ISSHPacketSender.WritePacket( IEnumerator<ISSHPacketSender> enumerator, Stream stream, SSHPacket packet, ref int count )
        {
            this.ProcessPayloadForTransmit( packet );

            if( enumerator.MoveNext() )
                enumerator.Current.WritePacket( enumerator, stream, packet, ref count );
        }

        #endregion

        #region protected methods

        protected void ProcessPayloadForTransmit( SSHPacket packet )
        {
            SSHPacketPayload payload = packet.OpaquePayload;

            this.ProcessPayloadForTransmit( payload, payload as ISSHConnectionProtocolChannelWindowDataConsumer );
        }

        protected void ProcessPayloadForTransmit( SSHPacketPayload payload, ISSHConnectionProtocolChannelWindowDataConsumer windowDataConsumer )
        {
            int windowDataConsumed = 0;

            if( windowDataConsumer != null )
            {
                windowDataConsumed = windowDataConsumer.ComputeWindowDataConsumption();
            }

            this.ProcessPayloadForTransmit( payload, windowDataConsumed );
        }

        protected void ProcessPayloadForTransmit( SSHPacketPayload payload, int windowDataConsumed )
        {
            byte id = payload.ID;
            SSHConnectionProtocolChannelState protocolState = this.State;

            if( ( protocolState < SSHConnectionProtocolChannelState.Closed ) || ( ( protocolState <= SSHConnectionProtocolChannelState.EofTransmit ) && ( id != ChannelClosePayload.PacketType ) ) )
            {
                throw new SSHChannelClosedException( this, protocolState );
            }

            if( windowDataConsumed > 0 )
            {
                bool success;

                do
                {
                    long currentRemoteWindowSize;

                    success = this.SubtractFromRemoteWindow( windowDataConsumed, out currentRemoteWindowSize );

                    if( success == false )
                    {
                        int timeout = this.ConnectionProtocolInternal.ConnectionManager.ReceivePayloadTimeout;

                        this.TraceWriterInternal.WriteLine( "Channel {0}/{1} remote window too small at {2} bytes to send {3} bytes of data. Waiting {4}ms for ChannelWindowAdjustPayload", this.SenderChannelInternal, this.RecipientChannelInternal, currentRemoteWindowSize, windowDataConsumed, timeout );

                        bool windowAdjusted = this.RemoteWindowAdjustedInternal.WaitOne( timeout );

                        protocolState = this.State;

                        if( protocolState <= SSHConnectionProtocolChannelState.EofTransmit )
                            throw new SSHChannelClosedException( this, protocolState );

                        if( windowAdjusted == false )
                        {
                            this.TraceWriterInternal.WriteLine("{0} has timed out after {1}ms waiting for {2}", "   ...SSHConnectionProtocolChannel.WritePacket()", timeout, typeof( ChannelWindowAdjustPayload ).Name);

                            throw new SSHTimeoutException(timeout, "SSHConnectionProtocolChannel.WritePacket()", typeof(ChannelWindowAdjustPayload).Name);
                        }
                    }
                }
                while( success == false );
            }
        }


        #endregion

        #region protected methods with corresponding public method that defaults some params
        public IAsyncResult BeginReceivePayload<PayloadType>( AsyncCallback callback, object state, SSHPacketIOManager packetIOManager, int timeout, bool trace ) where PayloadType : SSHPacketPayload, new()
        {
            return BeginReceivePayload( callback, state, packetIOManager, timeout, trace, typeof (PayloadType) );
        }

        //---------------------------------------------------------------------
        public IAsyncResult BeginReceivePayload( AsyncCallback callback, object state, SSHPacketIOManager packetIOManager, int timeout, bool trace, params Type[] payloadTypes )
        {
            int ourChannel = this.SenderChannelInternal;

            return packetIOManager.BeginReceivePayload(
                     callback,
                     state,
                     delegate( SSHPacketPayload _payload )
                     {
                         ChannelPayload channelPayload = _payload as ChannelPayload;

                         return (channelPayload != null) && (channelPayload.RecipientChannel == ourChannel);
                     },
                     timeout, trace, payloadTypes );
        }
        //---------------------------------------------------------------------

        public SSHPacketPayload EndReceivePayload( SSHPacketIOManager packetIOManager, IAsyncResult asyncResult )
        {
            SSHPacketPayload payload = packetIOManager.EndReceivePayload( asyncResult );

            if( payload != null )
                this.ProcessPayloadForReceive( payload, true );

            return payload;
        }

        public PayloadType ReceivePayload<PayloadType>( SSHPacketIOManager packetIOManager ) where PayloadType : SSHPacketPayload, new()
        {
            return ReceivePayload( packetIOManager, true, false, typeof ( PayloadType ) ) as PayloadType;
        }

        public PayloadType ReceivePayload<PayloadType>( SSHPacketIOManager packetIOManager, bool wait, bool trace ) where PayloadType : SSHPacketPayload, new()
        {
            return ReceivePayload( packetIOManager, wait, trace, typeof ( PayloadType ) ) as PayloadType;
        }

        public PayloadType ReceivePayload<PayloadType>( SSHPacketIOManager packetIOManager, int timeout, bool trace ) where PayloadType : SSHPacketPayload, new()
        {
            return ReceivePayload( packetIOManager, timeout, true, null, trace, typeof ( PayloadType ) ) as PayloadType;
        }

        public PayloadType ReceivePayload<PayloadType>( SSHPacketIOManager packetIOManager, int timeout, bool trace, WaitHandle cancelReceive ) where PayloadType : SSHPacketPayload, new()
        {
            return ReceivePayload( packetIOManager, timeout, true, cancelReceive, trace, typeof ( PayloadType ) ) as PayloadType;
        }

        public PayloadType ReceivePayload<PayloadType>( SSHPacketIOManager packetIOManager, int timeout, bool throwTimeoutException, bool trace ) where PayloadType : SSHPacketPayload, new()
        {
            return ReceivePayload( packetIOManager, timeout, throwTimeoutException, null, trace, typeof ( PayloadType ) ) as PayloadType;
        }

        public PayloadType ReceivePayload<PayloadType>( SSHPacketIOManager packetIOManager, int timeout, bool throwTimeoutException, WaitHandle cancelReceive, bool trace ) where PayloadType : SSHPacketPayload, new()
        {
            return ReceivePayload( packetIOManager, timeout, throwTimeoutException, cancelReceive, trace, typeof ( PayloadType ) ) as PayloadType;
        }

        public SSHPacketPayload ReceivePayload( SSHPacketIOManager packetIOManager, params Type[] payloadTypes )
        {
            return this.ReceivePayload( packetIOManager, true, false, payloadTypes );
        }

        public SSHPacketPayload ReceivePayload( SSHPacketIOManager packetIOManager, bool wait, bool trace, params Type[] payloadTypes )
        {
            int timeout;

            if( wait )
            {
                timeout = this.ConnectionProtocolInternal.ConnectionManager.ReceivePayloadTimeout;
            }
            else
            {
                timeout = 0;
            }

            return this.ReceivePayload( packetIOManager, timeout, true, null, trace, payloadTypes );
        }

        public SSHPacketPayload ReceivePayload( SSHPacketIOManager packetIOManager, int timeout, bool trace, params Type[] payloadTypes )
        {
            return this.ReceivePayload( packetIOManager, timeout, true, null, trace, payloadTypes );
        }

        public SSHPacketPayload ReceivePayload( SSHPacketIOManager packetIOManager, int timeout, bool throwTimeoutException, bool trace, params Type[] payloadTypes )
        {
            return this.ReceivePayload( packetIOManager, timeout, throwTimeoutException, null, trace, payloadTypes );
        }

        public SSHPacketPayload ReceivePayload( SSHPacketIOManager packetIOManager, int timeout, bool throwTimeoutException, WaitHandle cancelReceive, bool trace, params Type[] payloadTypes )
        {
            SSHPacketPayload payload = packetIOManager.ReceivePayload( this.PacketIOManagerPacketHandler, timeout, throwTimeoutException, cancelReceive, trace, payloadTypes );

            if( payload != null )
                this.ProcessPayloadForReceive( payload, true );

            return payload;
        }
        #endregion

        #region public PacketIOManagerPacketHandler methods
        public bool PacketIOManagerPacketHandler( SSHPacket packet )
        {
            return this.PacketIOManagerPacketHandler( packet.OpaquePayload );
        }

        public bool PacketIOManagerPacketHandler( SSHPacketPayload payload )
        {
            return this.PacketIOManagerPacketHandler( payload as ChannelPayload );
        }

        public bool PacketIOManagerPacketHandler( ChannelPayload channelPayload )
        {
            return this.PacketIOManagerPacketHandler( channelPayload, true );
        }

        public bool PacketIOManagerPacketHandler( ChannelPayload channelPayload, bool autoAdjustLocalWindow )
        {
            // to handle (receive) a payload we must ensure it is from the right sender
            bool handle = (channelPayload != null) && (channelPayload.RecipientChannel == this.SenderChannelInternal);

            if( handle )
                this.ProcessPayloadForReceive( channelPayload, autoAdjustLocalWindow );

            return handle;
        }
        #endregion

        #region ISSHPacketReceiver Members


        void ISSHPacketReceiver.ReadPacket( IEnumerator<ISSHPacketReceiver> enumerator, Stream stream, ref int packetLength, ref SSHPacket packet, ref int count )
        {
            if( enumerator.MoveNext() )
                enumerator.Current.ReadPacket( enumerator, stream, ref packetLength, ref packet, ref count );

            if( packet == null )
                return;

            this.ProcessPayloadForReceive( packet.OpaquePayload, true );
        }

        #endregion

        #region protected methods

        protected void ProcessPayloadForReceive( SSHPacketPayload payload )
        {
            this.ProcessPayloadForReceive( payload, true );
        }

        protected void ProcessPayloadForReceive( SSHPacketPayload payload, bool autoAdjustLocalWindow )
        {
            byte id = payload.ID;
            SSHConnectionProtocolChannelState protocolState = this.State;

            if( ( protocolState < SSHConnectionProtocolChannelState.Closed ) || ( ( protocolState == SSHConnectionProtocolChannelState.EofReceive ) && ( id != ChannelClosePayload.PacketType ) ) )
            {
                throw new SSHChannelClosedException( this, protocolState );
            }

            ISSHConnectionProtocolChannelWindowDataConsumer windowDataConsumer = payload as ISSHConnectionProtocolChannelWindowDataConsumer;

            if( windowDataConsumer != null )
            {
                long windowAdjustmentBytes, currentLocalWindowSize;
                int windowDataConsumed = windowDataConsumer.ComputeWindowDataConsumption();
                
                bool successful = this.ProcessLocalWindow( windowDataConsumed, autoAdjustLocalWindow, out windowAdjustmentBytes, out currentLocalWindowSize );

                if( successful == false )
                {
                    this.TraceWriterInternal.WriteLine("SSHConnectionProtocolChannel.ProcessPayloadForReceive() local window is empty. Packet '{0}' consuming {1} bytes would make the window, currently at {2} bytes, empty", (SSHConstants.PacketID)id, windowDataConsumed, currentLocalWindowSize);

                    throw new SSHChannelWindowEmptyException( this, windowDataConsumed, currentLocalWindowSize );
                }
            }
        }

        protected bool ProcessLocalWindow( int dataSize )
        {
            return this.ProcessLocalWindow( dataSize, true );
        }

        protected bool ProcessLocalWindow( int dataSize, bool autoAdjust )
        {
            long windowAdjustmentBytes, currentLocalWindowSize;

            return this.ProcessLocalWindow( dataSize, autoAdjust, out windowAdjustmentBytes, out currentLocalWindowSize );
        }

        protected bool ProcessLocalWindow( int dataSize, bool autoAdjust, out long windowAdjustmentBytes, out long currentLocalWindowSize )
        {
            bool successful = this.SubtractFromLocalWindow( dataSize, out windowAdjustmentBytes, out currentLocalWindowSize );

            if( successful && autoAdjust )
                this.AdjustLocalWindow( windowAdjustmentBytes, currentLocalWindowSize );

            return successful;
        }

        public void AdjustLocalWindow( long windowAdjustmentBytes )
        {
            // we are going to add to the window so we need to know the current value
            long currentLocalWindowSize = this.CurrentLocalWindowSize;

            this.AdjustLocalWindow( windowAdjustmentBytes, currentLocalWindowSize );
        }

        protected void AdjustLocalWindow( long windowAdjustmentBytes, long currentLocalWindowSize )
        {
            if( windowAdjustmentBytes > 0 )
            {
                SSHPacketIOManager packetIOManager = this.ConnectionProtocolInternal.ConnectionManager.PacketIOManager;

                ChannelWindowAdjustPayload windowAdjustmentPayload = new ChannelWindowAdjustPayload();

                windowAdjustmentPayload.RecipientChannel = this.RecipientChannelInternal;
                windowAdjustmentPayload.BytesToAdd = (int)windowAdjustmentBytes;

                try
                {
                    this.TraceWriterInternal.WriteLine("SSHConnectionProtocolChannel.AdjustLocalWindow() sends SSH_MSG_CHANNEL_WINDOW_ADJUST on channel {0}/{1} adding {2} bytes to make local window {3} bytes", this.SenderChannelInternal ,windowAdjustmentPayload.RecipientChannel, windowAdjustmentPayload.BytesToAdd, currentLocalWindowSize + windowAdjustmentPayload.BytesToAdd );

                    packetIOManager.SendPayload( windowAdjustmentPayload );

                    this.AddToLocalWindow( windowAdjustmentPayload.BytesToAdd );
                }
                catch
                {
                    // we don't really care if this fails, it will probably succeed during the next packet send/receive
                }
            }
        }

        #endregion

        #region object override methods

        public override string ToString()
        {
            return this.SenderChannelInternal.ToString() + "/" + this.RecipientChannelInternal.ToString();
        }
        
        #endregion
    }
}
