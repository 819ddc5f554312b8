/*
 * Sits between a connection's streams and its protocol layers. m_queue's lock guards the queue,
 * the claimed set, the waiter list and m_ended. A waiting receive registers an event under that
 * lock, and every arrival, release or end sets all registered events so that each waiter rescans.
 * Sends take m_sendLock instead and never touch the queue. The stream ends once, through
 * DoDisconnect or when the reader stops; after that, every receive without a queued match throws,
 * and every send throws.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// Reads and writes SSH packets over an ISSHIOManager. A reader thread runs the inbound chain
    /// (the registered receivers, then this manager, which creates the payload by its ID) and
    /// queues each payload; callers take payloads from the queue by type and filter, leaving the
    /// others for other callers. Sends run the outbound chain of the registered senders.
    /// </summary>
    public class SSHPacketIOManager : ISSHPacketReceiver
    {
        #region protected fields

        protected SSHConnectionManager ConnectionManagerInternal;
        protected ISSHIOManager IOManagerInternal;
        protected ISSHTraceWriter TraceWriterInternal;

        /// <summary>
        /// Reset while a key exchange is under way: only transport messages (IDs below 50) may be
        /// sent then (RFC 4253 section 7.1).
        /// </summary>
        protected ManualResetEvent SendAllowedInternal = new ManualResetEvent( true );

        #endregion

        #region private fields

        private readonly List<ISSHPacketReceiver> m_receivers = new List<ISSHPacketReceiver>();
        private readonly List<ISSHPacketSender> m_senders = new List<ISSHPacketSender>();
        /// <summary>
        /// Maps a message ID to a factory for its payload class. A later registration for the same
        /// ID replaces the earlier one, and the reader drops packets whose ID has no entry.
        /// </summary>
        private readonly Dictionary<byte, Func<SSHPacketPayload>> m_payloadTypes = new Dictionary<byte, Func<SSHPacketPayload>>();
        /// <summary>
        /// Payloads in arrival order; a receive removes whichever entry matches, not only the head,
        /// so unmatched payloads wait for other callers.
        /// </summary>
        private readonly List<SSHPacketPayload> m_queue = new List<SSHPacketPayload>();
        /// <summary>
        /// Payloads whose filter is running in some caller; other callers skip them until they are
        /// released.
        /// </summary>
        private readonly HashSet<SSHPacketPayload> m_claimed = new HashSet<SSHPacketPayload>();
        /// <summary>
        /// One event for each receive that is waiting; WakeWaiters sets them all.
        /// </summary>
        private readonly List<EventWaitHandle> m_waiters = new List<EventWaitHandle>();
        /// <summary>
        /// Makes each packet's bytes reach the output stream whole, with no other send interleaved.
        /// </summary>
        private readonly object m_sendLock = new object();
        /// <summary>
        /// Once true, only DoConnect sets it back to false.
        /// </summary>
        private bool m_ended;
        private Thread m_reader;

        #endregion

        public SSHPacketIOManager()
        {
            this.TraceWriterInternal = new SSHNullTraceWriter();
        }

        public SSHConnectionManager ConnectionManager
        {
            get { return this.ConnectionManagerInternal; }
        }

        /// <summary>
        /// Raised at most once per connection, outside the queue lock, by whichever path ends the
        /// stream first.
        /// </summary>
        public event Action PacketStreamEnded;

        #region registration

        public void AddPacketPayloadType<T>( byte id ) where T : SSHPacketPayload, new()
        {
            lock( m_payloadTypes )
            {
                // Each packet with this ID gets a new instance from T's parameterless constructor.
                m_payloadTypes[ id ] = () => new T();
            }
        }

        public void AddPacketReceiver( ISSHPacketReceiver receiver )
        {
            // Receivers run in registration order, ahead of this manager's own ReadPacket.
            m_receivers.Add( receiver );
        }

        public void AddPacketSender( ISSHPacketSender sender )
        {
            // Senders run in registration order; with none, SendPayload writes the bare payload.
            m_senders.Add( sender );
        }

        #endregion

        #region connection

        /// <summary>
        /// Takes the streams of ioManager and starts reading packets from them.
        /// </summary>
        public void DoConnect( SSHConnectionManager connectionManager, ISSHIOManager ioManager, SSHProtocolManager protocolManager )
        {
            this.ConnectionManagerInternal = connectionManager;
            this.IOManagerInternal = ioManager;
            this.TraceWriterInternal = connectionManager.TraceWriter;

            ioManager.DoConnect();

            lock( m_queue )
            {
                // Reset under the lock so that a reconnect starts with no old payloads and
                // receives stop throwing.
                m_ended = false;
                m_queue.Clear();
            }

            m_reader = new Thread( this.ReadPackets );
            // A background thread, so a reader blocked on the socket does not keep the process
            // alive.
            m_reader.IsBackground = true;
            m_reader.Name = this.GetType().Name + " reader";
            m_reader.Start();
        }

        /// <summary>
        /// Stops the reader and wakes every caller waiting for a payload; the streams themselves
        /// are closed by their owner.
        /// </summary>
        public virtual void DoDisconnect()
        {
            // Ending the stream first makes waiters throw and stops the reader's loop;
            // ShutdownRead then frees a read that is already blocked.
            this.EndPacketStream();

            if( this.IOManagerInternal != null )
                this.IOManagerInternal.ShutdownRead();

            Thread reader = m_reader;

            // No join when called on the reader thread itself, such as from a PacketStreamEnded
            // handler, since that thread would wait on itself; otherwise the join gives up after
            // 5000 ms.
            if( ( reader != null ) && ( reader != Thread.CurrentThread ) )
                reader.Join( 5000 );

            m_reader = null;
            // Set again so that a send blocked by BlockSends wakes and fails on m_ended instead of
            // waiting out its timeout.
            this.SendAllowedInternal.Set();
        }

        public void BlockSends()
        {
            // While the event is reset, SendPayload holds back IDs of 50 and up; lower IDs still
            // go out.
            this.SendAllowedInternal.Reset();
        }

        public void AllowSends()
        {
            this.SendAllowedInternal.Set();
        }

        #endregion

        #region send

        public int SendPayload( SSHPacketPayload payload )
        {
            return this.SendPayload( payload, true );
        }

        public virtual int SendPayload( SSHPacketPayload payload, bool trace )
        {
            // Example: with the default 60000 ms, an SSH_MSG_CHANNEL_DATA (94) sent during a key
            // exchange waits up to 60 s for AllowSends and then throws SSHTimeoutException, while
            // an SSH_MSG_KEXDH_INIT (30) goes out at once.
            if( payload.ID >= 50 && !this.SendAllowedInternal.WaitOne( this.ConnectionManagerInternal.ReceivePayloadTimeout ) )
                throw new SSHTimeoutException( this.ConnectionManagerInternal.ReceivePayloadTimeout, "SSHPacketIOManager.SendPayload()", "the end of the key exchange" );

            // Once the stream has ended, a send fails before tracing or touching the stream.
            if( m_ended )
                throw new SSHDisconnectedException( "The connection is closed." );

            if( trace )
                this.TraceWriterInternal.WriteLine( "SSHPacketIOManager sends {0}", ( SSHConstants.PacketID )payload.ID );

            lock( m_sendLock )
            {
                SSHPacket packet = new SSHPacket( payload );
                Stream stream = this.IOManagerInternal.OutputStream;
                // The first sender gets the enumerator itself and calls the next sender through
                // it; the last one writes the packet.
                IEnumerator<ISSHPacketSender> enumerator = m_senders.GetEnumerator();
                int count = 0;

                if( enumerator.MoveNext() )
                    enumerator.Current.WritePacket( enumerator, stream, packet, ref count );
                else
                    payload.Write( stream, ref count );

                // Flushed inside the lock, so the whole packet leaves before another send starts
                // writing.
                stream.Flush();

                // The byte count that the chain added up for this packet.
                return count;
            }
        }

        #endregion

        #region receive

        public T ReceivePayload<T>() where T : SSHPacketPayload
        {
            // Waits up to ReceivePayloadTimeout and throws on timeout; the cast holds because only
            // instances of T match.
            return ( T )this.ReceivePayload( null, true, false, typeof( T ) );
        }

        public SSHPacketPayload ReceivePayload( Predicate<SSHPacketPayload> filter, params Type[] payloadTypes )
        {
            return this.ReceivePayload( filter, true, false, payloadTypes );
        }

        /// <summary>
        /// Without wait, returns null at once when no matching payload is queued.
        /// </summary>
        public SSHPacketPayload ReceivePayload( Predicate<SSHPacketPayload> filter, bool wait, bool trace, params Type[] payloadTypes )
        {
            // Even without wait, an ended stream with no match throws SSHDisconnectedException
            // rather than returning null.
            return this.ReceivePayload( filter, wait ? this.ConnectionManagerInternal.ReceivePayloadTimeout : 0, wait, null, trace, payloadTypes );
        }

        /// <summary>
        /// Takes the first queued payload of one of payloadTypes (any type when none is given)
        /// that filter accepts. Waits at most timeout ms (-1: no limit); returns null when
        /// cancelReceive is set, or on timeout when throwTimeoutException is false. Throws
        /// SSHDisconnectedException once the packet stream has ended and nothing matches.
        /// </summary>
        public SSHPacketPayload ReceivePayload( Predicate<SSHPacketPayload> filter, int timeout, bool throwTimeoutException, WaitHandle cancelReceive, bool trace, params Type[] payloadTypes )
        {
            // The deadline is fixed once, so every rescan after a wakeup shares the original
            // timeout instead of restarting it; when timeout is negative the deadline is not used.
            DateTime deadline = DateTime.UtcNow.AddMilliseconds( Math.Max( timeout, 0 ) );

            // One event per call, reused on every pass of the loop and disposed at the end.
            using( ManualResetEvent arrived = new ManualResetEvent( false ) )
            {
                while( true )
                {
                    List<SSHPacketPayload> candidates = new List<SSHPacketPayload>();
                    bool ended;

                    // The scan, the ended flag and the waiter registration are taken in one locked
                    // step, so a payload queued just after the scan still sets arrived and forces
                    // another pass.
                    lock( m_queue )
                    {
                        foreach( SSHPacketPayload queued in m_queue )
                        {
                            if( !m_claimed.Contains( queued ) && SSHPacketIOManager.IsOfType( queued, payloadTypes ) )
                                candidates.Add( queued );
                        }

                        ended = m_ended;
                        arrived.Reset();
                        m_waiters.Add( arrived );
                    }

                    try
                    {
                        SSHPacketPayload payload = this.TakeFirst( candidates, filter );

                        if( payload != null )
                        {
                            if( trace )
                                this.TraceWriterInternal.WriteLine( "SSHPacketIOManager received {0}", payload.GetType().Name );

                            return payload;
                        }

                        // The end is checked only after a failed take, so payloads queued before
                        // the end are still delivered.
                        if( ended )
                            throw new SSHDisconnectedException( "The connection was closed while waiting for " + SSHPacketIOManager.PayloadTypesToString( payloadTypes ) + "." );

                        // Example: with a timeout of 60000 and 59950 ms already spent, remaining
                        // is 50; once the deadline passes it clamps to 0 and the wait is skipped
                        // as a timeout.
                        int remaining = ( timeout < 0 ) ? Timeout.Infinite : ( int )Math.Max( 0, ( deadline - DateTime.UtcNow ).TotalMilliseconds );
                        // Index 0 is arrived and index 1 is cancelReceive; without a cancel
                        // handle, a plain wait on arrived is mapped to the same codes.
                        int signaled = ( remaining == 0 ) ? WaitHandle.WaitTimeout
                          : ( cancelReceive == null ) ? ( arrived.WaitOne( remaining ) ? 0 : WaitHandle.WaitTimeout )
                          : WaitHandle.WaitAny( new WaitHandle[] { arrived, cancelReceive }, remaining );

                        // Cancellation returns null even when throwTimeoutException is true.
                        if( signaled == 1 )
                            return null;

                        // A signal on arrived falls through and loops back to rescan.
                        if( signaled == WaitHandle.WaitTimeout )
                        {
                            if( throwTimeoutException )
                                throw new SSHTimeoutException( timeout, "SSHPacketIOManager.ReceivePayload()", SSHPacketIOManager.PayloadTypesToString( payloadTypes ) );

                            return null;
                        }
                    }
                    finally
                    {
                        // Deregistered on every exit, whether by return, throw or next pass, so
                        // WakeWaiters never sets the event after the using block disposes it.
                        lock( m_queue )
                        {
                            m_waiters.Remove( arrived );
                        }
                    }
                }
            }
        }

        public IAsyncResult BeginReceivePayload( AsyncCallback callback, object state, Predicate<SSHPacketPayload> filter, bool trace, params Type[] payloadTypes )
        {
            return this.BeginReceivePayload( callback, state, filter, this.ConnectionManagerInternal.ReceivePayloadTimeout, trace, payloadTypes );
        }

        public IAsyncResult BeginReceivePayload( AsyncCallback callback, object state, Predicate<SSHPacketPayload> filter, int timeout, bool trace, params Type[] payloadTypes )
        {
            // LongRunning gives the blocking wait its own thread. state becomes the task's
            // AsyncState, and timeouts always throw and surface through EndReceivePayload.
            Task<SSHPacketPayload> task = new Task<SSHPacketPayload>( _state => this.ReceivePayload( filter, timeout, true, null, trace, payloadTypes ), state, TaskCreationOptions.LongRunning );

            if( callback != null )
                task.ContinueWith( _task => callback( _task ) );

            task.Start();

            return task;
        }

        public SSHPacketPayload EndReceivePayload( IAsyncResult asyncResult )
        {
            // GetResult rethrows the task's own exception, such as SSHTimeoutException, rather
            // than an AggregateException.
            return ( ( Task<SSHPacketPayload> )asyncResult ).GetAwaiter().GetResult();
        }

        public static string PayloadTypesToString( Type[] payloadTypes )
        {
            if( ( payloadTypes == null ) || ( payloadTypes.Length == 0 ) )
                return "any payload";

            // Example: two types named A and B give "A or B".
            return string.Join( " or ", Array.ConvertAll( payloadTypes, type => type.Name ) );
        }

        private static bool IsOfType( SSHPacketPayload payload, Type[] payloadTypes )
        {
            // Derived types match too, since IsInstanceOfType accepts subclasses; a null or empty
            // array matches any payload.
            return ( payloadTypes == null ) || ( payloadTypes.Length == 0 ) || Array.Exists( payloadTypes, type => type.IsInstanceOfType( payload ) );
        }

        /// <summary>
        /// Runs the filter outside the queue lock, since it may send (a channel adjusts its
        /// window); a claim keeps two callers from filtering the same payload at once.
        /// </summary>
        private SSHPacketPayload TakeFirst( List<SSHPacketPayload> candidates, Predicate<SSHPacketPayload> filter )
        {
            foreach( SSHPacketPayload candidate in candidates )
            {
                lock( m_queue )
                {
                    // Skips a candidate that another caller has taken since the snapshot, or one
                    // whose filter is running elsewhere.
                    if( !m_queue.Contains( candidate ) || !m_claimed.Add( candidate ) )
                        continue;
                }

                bool taken = false;

                try
                {
                    // A null filter accepts the first candidate; if the filter throws, the payload
                    // is released and stays queued, and the exception propagates.
                    taken = ( filter == null ) || filter( candidate );
                }
                finally
                {
                    lock( m_queue )
                    {
                        m_claimed.Remove( candidate );

                        if( taken )
                            m_queue.Remove( candidate );
                        else
                            this.WakeWaiters();
                    }
                }

                if( taken )
                    return candidate;
            }

            return null;
        }

        private void WakeWaiters()
        {
            foreach( EventWaitHandle waiter in m_waiters )
                waiter.Set();
        }

        #endregion

        #region reader

        private void ReadPackets()
        {
            Stream stream = this.IOManagerInternal.InputStream;

            // The receivers are all registered before the manager connects.
            List<ISSHPacketReceiver> chain = new List<ISSHPacketReceiver>( m_receivers );
            // This manager ends the chain; its ReadPacket reads the ID and the payload.
            chain.Add( this );

            try
            {
                while( !m_ended )
                {
                    // A new enumerator for each packet restarts the chain at the first receiver.
                    IEnumerator<ISSHPacketReceiver> enumerator = chain.GetEnumerator();
                    SSHPacket packet = null;
                    int packetLength = 0;
                    int count = 0;

                    enumerator.MoveNext();
                    enumerator.Current.ReadPacket( enumerator, stream, ref packetLength, ref packet, ref count );

                    // A pass that read no bytes ends the loop, and with it the packet stream.
                    if( count == 0 )
                        break;

                    // Packets without a payload, such as those with an unregistered ID, are
                    // consumed but not queued.
                    if( ( packet != null ) && ( packet.OpaquePayload != null ) )
                    {
                        lock( m_queue )
                        {
                            m_queue.Add( packet.OpaquePayload );
                            this.WakeWaiters();
                        }
                    }
                }
            }
            catch( Exception exception )
            {
                // An exception after m_ended is set, as when DoDisconnect closes the stream under
                // a blocked read, is not traced.
                if( !m_ended )
                    this.TraceWriterInternal.WriteLine( "SSHPacketIOManager reader stops: {0}: {1}", exception.GetType().Name, exception.Message );
            }

            // Reached both on a normal end and after an exception, so waiters always wake.
            this.EndPacketStream();
        }

        private void EndPacketStream()
        {
            bool raise;

            lock( m_queue )
            {
                // Only the first caller sees m_ended as false, so the event fires once even when
                // the reader and DoDisconnect both end the stream.
                raise = !m_ended;
                m_ended = true;
                // Woken waiters still take any matching payload left in the queue, and throw only
                // when none is left.
                this.WakeWaiters();
            }

            Action handler = this.PacketStreamEnded;

            // Raised outside the lock, so a handler that receives or disconnects does not run
            // while m_queue is held.
            if( raise && ( handler != null ) )
                handler();
        }

        void ISSHPacketReceiver.ReadPacket( IEnumerator<ISSHPacketReceiver> enumerator, Stream stream, ref int packetLength, ref SSHPacket packet, ref int count )
        {
            // ReadActualID is virtual, so a derived class can change how the first byte is
            // obtained.
            byte id = this.ReadActualID( stream, ref count );
            Func<SSHPacketPayload> create;

            lock( m_payloadTypes )
            {
                // An unregistered ID leaves create null, so the packet is drained and dropped.
                m_payloadTypes.TryGetValue( id, out create );
            }

            if( create != null )
            {
                // The packet is handed on before its payload is read, since how it reads may
                // depend on what OnSSHPacketCreated attaches.
                packet = this.OnSSHPacketCreated( new SSHPacket( create() ) );
                packet.OpaquePayload.ReadPayload( stream, ref count );

                this.TraceWriterInternal.WriteLine( "SSHPacketIOManager received {0}", this.TracePacketReceived( packet, id ) );
            }
            else
            {
                this.TraceWriterInternal.WriteLine( "SSHPacketIOManager ignores unknown packet {0}", id );
            }

            // What the payload left unread belongs to this packet, not to the next one.
            byte[] rest = new byte[ 4096 ];
            int read;

            // The loop ends only when Read returns 0, so the stream given here must end where the
            // packet ends.
            while( ( read = stream.Read( rest, 0, rest.Length ) ) > 0 )
                count += read;
        }

        protected virtual byte ReadActualID( Stream stream, ref int count )
        {
            return SSHByte.Read( stream, ref count );
        }

        protected virtual SSHPacket OnSSHPacketCreated( SSHPacket packet )
        {
            return packet;
        }

        protected virtual string TracePacketReceived( SSHPacket packet, byte id )
        {
            // An ID with no PacketID name prints as its number, since an undefined enum value
            // formats that way.
            return ( ( SSHConstants.PacketID )id ).ToString();
        }

        #endregion
    }
}
