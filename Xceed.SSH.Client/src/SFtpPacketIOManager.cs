/*
 * Carries SFTP packets inside the data messages of an existing SSH channel, and hands that channel
 * to the base packet manager as if it were a connection of its own. DoConnect records the channel,
 * its two channel numbers, the outer manager and the SFtp object. It then gives the base an inner
 * I/O manager whose input is an SFtpPacketInputStream reading channel data through the outer
 * manager, and whose output is refused. Incoming bytes pass through SFtpPacketProcessor, which
 * strips each SFTP length prefix. SendPayload wraps outgoing payloads in SFtpChannelDataPayload
 * and sends them on the channel through the outer manager; it needs DoConnect to have run first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Threading;
using Xceed.SSH.Protocols;
using Xceed.SSH.SFtp;
using Xceed.Utils.Streams;
using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  public class SFtpPacketIOManager : SSHPacketIOManager, ISSHPacketReceiver
  {
    #region Class SFtpIOManager
    /// <summary>
    /// I/O manager handed to the base: reads come from the given stream and writes are refused.
    /// ShutdownRead sets the event that the input stream passes to its blocking receive, so a
    /// pending read can end.
    /// </summary>
    private class SFtpIOManager : ISSHIOManager
    {
      #region Private Fields
      private Stream m_sftpPacketInputStream;
      private EventWaitHandle m_endRead;
      #endregion

      #region Public Constructors
      public SFtpIOManager( Stream packetInputStream, EventWaitHandle endRead )
      {
        if( packetInputStream == null )
          throw new ArgumentNullException( "packetInputStream" );

        m_sftpPacketInputStream = packetInputStream;
        m_endRead = endRead;
      }
      #endregion

      #region ISSHIOManager Members
      /// <see cref="Xceed.SSH.Core.ISSHIOManager.DoConnect"/>
      public void DoConnect()
      {
      }

      /// <see cref="Xceed.SSH.Core.ISSHIOManager.DoDisconnect"/>
      public void DoDisconnect()
      {
        if( m_sftpPacketInputStream != null )
        {
          m_sftpPacketInputStream.Close();
          m_sftpPacketInputStream = null;
        }
      }

      /// <see cref="Xceed.SSH.Core.ISSHIOManager.ShutdownRead"/>
      public void ShutdownRead()
      {
        m_endRead.Set();
      }

      /// <see cref="Xceed.SSH.Core.ISSHIOManager.InputStream"/>
      public Stream InputStream
      {
        get
        {
          return m_sftpPacketInputStream;
        }
      }

      /// <see cref="Xceed.SSH.Core.ISSHIOManager.OutputStream"/>
      public Stream OutputStream
      {
        get
        {
          // Writing is refused here; the enclosing class's SendPayload sends outgoing payloads on
          // the channel instead.
          throw new NotSupportedException();
        }
      }
      #endregion
    }
    #endregion

    #region Class SFtpPacketProcessor
    /// <summary>
    /// Reads the 4-byte SFTP length and passes the next receiver in the chain a WindowStream
    /// limited to that many bytes, so later receivers see exactly one SFTP packet. If the length
    /// cannot be read or no receiver follows, nothing is passed on.
    /// </summary>
    private class SFtpPacketProcessor : ISSHPacketReceiver
    {
      #region ISSHPacketReceiver methods
      void ISSHPacketReceiver.ReadPacket( IEnumerator<ISSHPacketReceiver> enumerator, Stream stream, ref int packetLength, ref SSHPacket packet, ref int count )
      {
        int length;

        if( SSHUInt32.TryRead( stream, out length, ref count ) && enumerator.MoveNext() )
        {
          WindowStream windowStream = new WindowStream( stream, length );
          windowStream.Transient = true;
          enumerator.Current.ReadPacket( enumerator, windowStream, ref packetLength, ref packet, ref count );
        }
      }
      #endregion
    }
    #endregion

    #region Class SFtpChannelDataPayload
    /// <summary>
    /// Channel data message whose data field holds one SFTP packet. By default that is the whole
    /// length-prefixed payload; after SetDataWindow with a non-negative count, it is a slice of
    /// that serialized form.
    /// </summary>
    private class SFtpChannelDataPayload : ChannelDataPayloadBase
    {
      #region Private Fields
      private SSHPacketPayload m_payload;
      private int m_payloadSize;
      private byte[] m_data;
      private int m_offset;
      private int m_count;
      #endregion

      #region Public Properties
      public SSHPacketPayload Payload
      {
        get
        {
          return m_payload;
        }
        set
        {
          m_payload = value;
          // The size is computed once, when the payload is set, and DoWrite's length prefixes use
          // this stored value.
          m_payloadSize = value.GetCurrentSize();
          m_data = null;
        }
      }

      public int PayloadSize
      {
        get
        {
          return m_payloadSize;
        }
      }
      #endregion

      #region Public Methods
      public void SetPayload( SSHPacketPayload payload )
      {
        this.Payload = payload;
      }

      public void SetPayload( SSHPacketPayload payload, int payloadSize )
      {
        m_payload = payload;
        m_payloadSize = payloadSize;
        m_data = null;
      }
      #endregion

      #region SSHPayload Members
      override public byte ID
      {
        get
        {
          return (byte)MessageCode.SSH_MSG_CHANNEL_DATA;
        }
      }
      #endregion

      #region SSHProtocol method overrides
      override public int GetPacketOverhead()
      {
        // Packet length (4), padding length (1),
        // Message code (1), Recipient channel (4)
        return 4 + 1 + 1 + SSHUInt32.Size;
      }
      #endregion

      #region SSHPacketPayload method overrides
      /// <summary>
      /// The leading SSHUInt32.Size is the data string's own length prefix. A 20-byte payload with
      /// no slice gives 4 + 24 = 28 bytes beyond the base, which matches DoWrite.
      /// </summary>
      override protected int DoGetCurrentSize()
      {
        return SSHUInt32.Size + this.ComputeWindowDataConsumption() + base.DoGetCurrentSize();
      }

      override protected void DoRead( Stream stream, ref int count )
      {
        throw new NotSupportedException();
      }

      override protected int DoWrite( Stream stream )
      {
        int count = base.DoWrite( stream );

        if( m_data == null )
        {
          // Writes the data as an SSH string: its length (4 + payload size), then the SFTP packet,
          // which is the payload size followed by the payload. For a 20-byte payload this writes
          // 24, then 20, then the 20 bytes.
          SSHUInt32.Write( SSHUInt32.Size + m_payloadSize, stream, ref count );
          SSHUInt32.Write( m_payloadSize, stream, ref count );
          m_payload.Write( stream, ref count );
        }
        else
        {
          SSHString.Write( m_data, m_offset, m_count, stream, ref count );
        }

        return count;
      }

      override public int ComputeWindowDataConsumption()
      {
        // Must match what DoWrite emits after its 4-byte prefix: the length-prefixed payload when
        // there is no slice, otherwise the slice count.
        return ( m_data == null ) ? SSHUInt32.Size + m_payloadSize : m_count;
      }

      /// <summary>
      /// A non-negative count serializes the length-prefixed payload into m_data on the first call
      /// only, then selects count bytes from offset. For example, a 20-byte payload with
      /// SetDataWindow(10, 14) gives a 24-byte array whose bytes 10 to 23 are written as a 14-byte
      /// string. A negative count drops the slice, and DoWrite goes back to the whole payload.
      /// </summary>
      override public void SetDataWindow( int offset, int count )
      {
        if( count >= 0 )
        {
          if( m_data == null )
          {
            using( MemoryStream stream = new MemoryStream( m_payloadSize ) )
            {
              int totalCount = 0;
              SSHUInt32.Write( m_payloadSize, stream, ref totalCount );
              m_payload.Write( stream, ref totalCount );
              m_data = stream.ToArray();
            }
          }

          m_offset = offset;
          m_count = count;
        }
        else
        {
          m_data = null;
        }
      }
      #endregion
    }
    #endregion


    #region Protected Member Data
    protected SSHConnectionProtocolChannel ChannelInternal;
    protected int RecipientChannelInternal;
    protected int SenderChannelInternal;
    protected SSHPacketIOManager OuterPacketIOManagerInternal;
    protected Xceed.SSH.SFtp.SFtp SFtpInternal;
    #endregion

    #region Private Fields
    private SFtpIOManager m_sftpIOManagerInternal;
    private SFtpPacketProcessor m_sftpPacketProcessor;
    /// <summary>
    /// Created by DoConnect and shared by the input stream and the inner I/O manager; DoDisconnect
    /// closes it.
    /// </summary>
    private EventWaitHandle m_endRead;
    #endregion

    #region Public Constructors
    public SFtpPacketIOManager()
    {
      m_sftpPacketProcessor = new SFtpPacketProcessor();
    }
    #endregion

    #region SSHPacketIOManager Members
    public void DoConnect( SSHConnectionProtocolChannel channel, SSHPacketIOManager packetIOManager, Xceed.SSH.SFtp.SFtp sftp )
    {
      // DO NOT call PacketIOManager.DoConnect
      // packetIOManager is the outer manager

      SSHConnectionManager connectionManager = packetIOManager.ConnectionManager;

      this.ConnectionManagerInternal = connectionManager;
      this.ChannelInternal = channel;

      this.RecipientChannelInternal = channel.RecipientChannel;
      this.SenderChannelInternal = channel.SenderChannel;

      this.OuterPacketIOManagerInternal = packetIOManager;

      this.SFtpInternal = sftp;

      base.AddPacketReceiver( m_sftpPacketProcessor );

      // A manual-reset event stays signalled once ShutdownRead sets it, so every later wait on it
      // returns at once.
      m_endRead = new ManualResetEvent(false);

      SFtpPacketInputStream sftpPacketInputStream = new SFtpPacketInputStream( OuterPacketIOManagerInternal, channel, m_endRead );

      m_sftpIOManagerInternal = new SFtpIOManager( sftpPacketInputStream, m_endRead );

      SSHProtocolManager protocolManager = connectionManager.ProtocolManager;

      // highly unusual use pattern of I/O managers,
      // override connection manager's I/O manager with an I/O manager that defines a connection through existing connection
      base.DoConnect( connectionManager, m_sftpIOManagerInternal, protocolManager );
    }

    /// <summary>
    /// Undoes DoConnect in this order: the base disconnects, then the inner input stream is closed,
    /// the event is closed, and every field DoConnect set is cleared. The null checks skip the
    /// closing steps on a second call.
    /// </summary>
    public override void DoDisconnect()
    {
      base.DoDisconnect();

      if( m_sftpIOManagerInternal != null )
      {
        m_sftpIOManagerInternal.DoDisconnect();
      }

      if( m_endRead != null )
      {
        m_endRead.Close();
        m_endRead = null;
      }

      this.ConnectionManagerInternal = null;
      this.ChannelInternal = null;

      this.RecipientChannelInternal = 0;
      this.SenderChannelInternal = 0;

      this.OuterPacketIOManagerInternal = null;

      this.SFtpInternal = null;

      m_sftpIOManagerInternal = null;
    }

    /// <see cref="Xceed.SSH.Core.SSHPacketIOManager.SendPayload"/>
    public override int SendPayload( SSHPacketPayload payload, bool trace )
    {
      SFtpChannelState channelState = (SFtpChannelState)ChannelInternal.State;

      // Sending is refused while the channel state is ordered below Connected; the message names
      // both channel numbers and the state.
      if( channelState < SFtpChannelState.Connected )
      {
        throw new SFtpIOException( "Cannot send SFtp packet because the SSH channel '{0}/{1}' is in state {2}",
          SenderChannelInternal,
          RecipientChannelInternal,
          ChannelInternal.State );
      }

      // Payloads that need the SFtp object receive it before being serialized, just as
      // OnSSHPacketCreated does for received packets.
      IRequiresSFtp requiresSFtp = payload as IRequiresSFtp;
      if( requiresSFtp != null )
      {
        requiresSFtp.SFtp = SFtpInternal;
      }

      SFtpChannelDataPayload channelDataPayload = new SFtpChannelDataPayload();
      channelDataPayload.RecipientChannel = RecipientChannelInternal;
      channelDataPayload.SetPayload( payload );

      if( trace )
      {
        SFtpPayload sftpPayload = payload as SFtpPayload;
        TraceWriterInternal.WriteLine( "SFtpPacketIOManager sends {0}. Req#{1}", (SFtpConstants.PacketType)payload.ID,
          ( sftpPayload != null ) ? sftpPayload.RequestID : -1 );
      }

      // The wrapped message goes out through the outer manager on the real connection. The trace
      // flag is not passed on, and the channel's result is returned unchanged.
      return ChannelInternal.SendPayload( OuterPacketIOManagerInternal, channelDataPayload, false );
    }

    override protected byte ReadActualID( Stream stream, ref int count )
    {
      return base.ReadActualID( stream, ref count );
    }

    override protected SSHPacket OnSSHPacketCreated( SSHPacket packet )
    {
      IRequiresSFtp requiresSFtp = packet.OpaquePayload as IRequiresSFtp;
      if( requiresSFtp != null )
      {
        requiresSFtp.SFtp = SFtpInternal;
      }

      return packet;
    }

    /// <summary>
    /// Trace text is the SFTP packet type for the id, then the payload class name (or "&lt;NULL
    /// PAYLOAD&gt;"), then the request number for an SFtpPayload, otherwise "n/a".
    /// </summary>
    override protected string TracePacketReceived( SSHPacket packet, byte id )
    {
      SFtpConstants.PacketType type = (SFtpConstants.PacketType)id;

      SSHPayload payload = packet.OpaquePayload;
      SFtpPayload sftpPayload = payload as SFtpPayload;

      return String.Format( "{0}/{1} Req#{2}",
        type.ToString(),
        ( payload != null ) ? payload.GetType().Name : "<NULL PAYLOAD>",
        ( sftpPayload != null ) ? sftpPayload.RequestID.ToString() : "n/a" );
    }
    #endregion
  }
}
