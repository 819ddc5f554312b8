/*
 * Exposes a channel's incoming data messages as a read-only byte stream. Read copies bytes from a
 * queue of received data arrays. When the queue runs dry, it blocks on the channel for the next
 * data payload, using the given packet manager. It keeps going until the caller's count is filled,
 * and returns fewer bytes only when the end-read handle stops a receive.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

using System.Security.Cryptography;
using Xceed.FileSystem;
using Xceed.SSH.Core;
using Xceed.SSH.Protocols;
using Xceed.Utils.Streams;

namespace Xceed.SSH.Client
{

  public class SFtpPacketInputStream : System.IO.Stream
  {
    private Object m_lock = new Object();
    protected SSHPacketIOManager PacketIOManagerInternal;
    protected SSHConnectionProtocolChannel ChannelInternal;
    protected Queue<byte[]> BufferQueueInternal;

    /// <summary>
    /// Position and bytes left in the array at the head of BufferQueueInternal; m_lock guards them
    /// together with the queue.
    /// </summary>
    private int m_currentBufferOffset;
    private int m_currentBufferCount;

    /// <summary>
    /// Signalled to stop a blocked receive; when the receive then returns no payload, Read returns
    /// the bytes already copied.
    /// </summary>
    private WaitHandle m_endRead;

    public SFtpPacketInputStream( SSHPacketIOManager packetIOManager, SSHConnectionProtocolChannel channel, WaitHandle endRead )
    {
      this.PacketIOManagerInternal = packetIOManager;
      this.ChannelInternal = channel;
      this.BufferQueueInternal = new Queue<byte[]>();

      m_endRead = endRead;
    }

    override public void Close()
    {
      base.Close();
    }

    override public bool CanRead
    {
      get
      {
        return true;
      }
    }

    override public bool CanSeek
    {
      get
      {
        return false;
      }
    }

    override public bool CanWrite
    {
      get
      {
        return false;
      }
    }


    override public void Flush()
    {
      // does nothing
    }

    override public long Length
    {
      get
      {
        return -1;
      }
    }

    override public long Position
    {
      get
      {
        return -1;
      }

      set
      {
      }
    }

    override public long Seek( long offset, SeekOrigin origin )
    {
      throw new NotSupportedException();
    }

    override public void SetLength( long value )
    {
      throw new NotSupportedException();
    }

    override public void Write( byte[] buffer, int offset, int count )
    {
      throw new NotSupportedException();
    }

    override public int Read( byte[] buffer, int offset, int count )
    {
      int bytesRead = 0;

      while( count > 0 )
      {
        lock( m_lock )
        {
          // For example, a 10-byte request with a 6-byte array queued copies 6 bytes and dequeues
          // it. A received 8-byte array then supplies 4 more, leaving offset 4 and count 4 for the
          // next Read.
          while( count > 0 && BufferQueueInternal.Count > 0 )
          {
            int size = m_currentBufferCount;
            if( size > count )
              size = count;

            byte[] currentBuffer = BufferQueueInternal.Peek();

            Buffer.BlockCopy( currentBuffer, m_currentBufferOffset, buffer, offset, size );
            m_currentBufferOffset += size;
            offset += size;

            m_currentBufferCount -= size;
            count -= size;
            bytesRead += size;

            // A used-up head is dequeued, and the next array, if any, becomes current from its
            // start.
            if( m_currentBufferCount <= 0 )
            {
              BufferQueueInternal.Dequeue();

              if( BufferQueueInternal.Count > 0 )
              {
                currentBuffer = BufferQueueInternal.Peek();
                m_currentBufferOffset = 0;
                m_currentBufferCount = currentBuffer.Length;
              }
            }
          }
        }

        if( count > 0 )
        {
          ChannelDataPayload payload = ChannelInternal.ReceivePayload<ChannelDataPayload>(
            PacketIOManagerInternal,
            -1,
            false,
            m_endRead );

          // negative timeout  => no timeout; the bytes copied so far are still returned
          if( payload == null )
            return bytesRead;

          byte[] source = payload.Data;
          lock( m_lock )
          {
            // The queue is empty here, because the copy loop stops with count still positive only
            // after draining it. So resetting offset and count points them at this new array.
            BufferQueueInternal.Enqueue( source );
            m_currentBufferOffset = 0;
            m_currentBufferCount = source.Length;
          }
        }
      }

      return bytesRead;
    }
  }
}
