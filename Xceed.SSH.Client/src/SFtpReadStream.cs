/*
 * Reads a remote file through SFTP with read-ahead. It keeps a list of blocks, ordered by file
 * offset, each either an outstanding read request or received data, and tops the list up after
 * every Read so that requests cover a target span past the current offset. Read copies from the
 * first blocks, and waits for a response only when nothing has been copied yet in that call. Seek
 * and Close drain outstanding responses and drop the list. The per-request query size and the
 * target span both start from a size computed for the channel, and the setters keep the query size
 * no larger than the target.
 */
using System;
using System.Collections.Generic;
using System.IO;

using System.Security.Cryptography;
using Xceed.FileSystem;
using Xceed.SSH.Core;
using Xceed.SSH.Protocols;
using Xceed.Utils.Streams;
using Xceed.SSH.SFtp;

namespace Xceed.SSH.Client
{
  public class SFtpReadStream : SFtpStream
  {
    #region class FileBlock
    /// <summary>
    /// ReadFilePayload holds the pending request until Read receives its response into Data and
    /// clears it.
    /// </summary>
    private class FileBlock
    {
      public ReadFilePayload ReadFilePayload;
      public ulong FileOffset;
      public byte[] Data;

      public FileBlock( ulong fileOffset, ReadFilePayload readFilePayload )
      {
        this.FileOffset = fileOffset;
        this.ReadFilePayload = readFilePayload;
      }
    }
    #endregion

    public const int DefaultReadBufferQuerySize = 32 * 1024;           // 32 KB -- Query 32 KB at once
    public const int DefaultReadBufferTargetSize = DefaultReadBufferQuerySize * 32; // 1 MB -- Bufferize up to 32 queries

    private LinkedList<FileBlock> m_bufferedData;
    private uint m_bufferSize;
    private uint m_readBufferTargetSize;
    private uint m_readBufferQuerySize;

    public SFtpReadStream( SFtpClient sftpClient, byte[] handle )
      : this( sftpClient, handle, false, FileOptions.None )
    {
    }

    public SFtpReadStream( SFtpClient sftpClient, byte[] handle, bool canSeek, FileOptions fileOptions )
      : this( sftpClient, handle, false, canSeek, fileOptions )
    {
    }

    public SFtpReadStream( SFtpClient sftpClient, byte[] handle, bool ownHandle, bool canSeek, FileOptions fileOptions )
      : base( sftpClient, handle, ownHandle, canSeek )
    {
      m_bufferedData = new LinkedList<FileBlock>();
      m_bufferSize = (uint)SFtpSession.ComputeStreamBufferSize( sftpClient.Channel, this );

      // With RandomAccess the read-ahead span is two buffer sizes, otherwise five; each request
      // asks for one buffer size.
      if( ( fileOptions & FileOptions.RandomAccess ) != 0 )
      {
        m_readBufferTargetSize = m_bufferSize * 2;
        m_readBufferQuerySize = m_bufferSize;
      }
      else
      {
        m_readBufferTargetSize = m_bufferSize * 5;
        m_readBufferQuerySize = m_bufferSize;
      }
    }

    public int ReadBufferQuerySize
    {
      get
      {
        return (int)m_readBufferQuerySize;
      }

      set
      {
        // A negative value becomes a large uint here and is clamped down to the target size.
        uint newValue = (uint)value;
        if( newValue > m_readBufferTargetSize )
        {
          newValue = m_readBufferTargetSize;
        }

        ISSHTraceWriter traceWriter = SFtpClientInternal.SSHClient.ConnectionProtocol.ConnectionManager.TraceWriter;
        if( traceWriter != null )
          traceWriter.WriteLine( "SFtpReadStream.ReadBufferQuerySize.set() from {0} to {1}", m_readBufferQuerySize, newValue );

        m_readBufferQuerySize = newValue;
      }
    }

    public int ReadBufferTargetSize
    {
      get
      {
        return (int)m_readBufferTargetSize;
      }

      set
      {
        uint newValue = (uint)value;
        // Values below the query size are raised to it, so the target always holds at least one
        // request.
        if( newValue < m_readBufferQuerySize )
        {
          newValue = m_readBufferQuerySize;
        }

        ISSHTraceWriter traceWriter = SFtpClientInternal.SSHClient.ConnectionProtocol.ConnectionManager.TraceWriter;
        if( traceWriter != null )
          traceWriter.WriteLine( "SFtpReadStream.ReadBufferTargetSize.set() from {0} to {1}", m_readBufferTargetSize, newValue );

        m_readBufferTargetSize = newValue;
      }
    }

    override public void Close()
    {
      this.ClearBufferedData();
      m_bufferedData = null;

      base.Close();
    }

    protected void ClearBufferedData()
    {
      if( m_bufferedData != null )
      {
        foreach( FileBlock fileBlock in m_bufferedData )
        {
          // Outstanding responses are received and discarded, so every request sent has its
          // response consumed before the blocks are dropped.
          if( fileBlock.ReadFilePayload != null && fileBlock.Data == null )
          {
            SFtpInternal.ReceiveReadFileResponse( fileBlock.ReadFilePayload );
          }
        }

        m_bufferedData.Clear();
      }
    }

    override public long Seek( long offset, SeekOrigin origin )
    {
      long result = base.Seek( offset, origin );
      // Buffered blocks belong to the old position; the next Read starts a fresh read-ahead from
      // the new offset.
      this.ClearBufferedData();

      return result;
    }

    override public bool CanRead
    {
      get
      {
        return true;
      }
    }

    override public bool CanWrite
    {
      get
      {
        return false; // No writing
      }
    }

    override public void Flush()
    {
      // does nothing
    }

    override public void Write( byte[] buffer, int offset, int count )
    {
      throw new NotSupportedException();
    }

    override public int Read( byte[] buffer, int offset, int count )
    {
      if( SFtpClientInternal == null )
        throw new ObjectDisposedException( "SFtpReadStream" );

      if( m_bufferedData.Count <= 0 )
      {
        this.LoadReadBuffer();
      }

      int bytesRead = 0;
      LinkedListNode<FileBlock> firstNode = m_bufferedData.First;

      if( firstNode == null )
        throw new FileSystemInternalException( "The file block list is empty." );

      FileBlock fileBlock = firstNode.Value;
      ulong fileByteOffset = (ulong)CurrentOffsetInternal;

      // Blocks are kept in offset order from the current position, so the first block must start
      // at or before it.
      if( fileBlock.FileOffset > fileByteOffset )
        throw new FileSystemInternalException( string.Format( "Unexpected state of the buffer. Current available block at {0} is beyond current file offset of {1}", fileBlock.FileOffset, fileByteOffset ) );

      while( firstNode != null && fileBlock.FileOffset <= fileByteOffset && count > bytesRead )
      {
        // A pending block is waited on only when nothing has been copied yet, so a Read that
        // already has data returns it instead of blocking.
        if( fileBlock.Data == null )
        {
          if( bytesRead != 0 )
            break;

          fileBlock.Data = SFtpInternal.ReceiveReadFileResponse( fileBlock.ReadFilePayload );
          fileBlock.ReadFilePayload = null;
        }

        // An empty response is taken as end of file, and Read returns 0.
        if( fileBlock.Data.Length == 0 )
          return 0;

        // Example with query size 32768: the first block holds 32768 bytes at offset 0, the
        // current offset is 1000 and count is 40000. That gives blockOffset 1000, copies 31768
        // bytes and removes the block. If the next block, at 32768, is still pending, the call
        // returns 31768.
        int blockOffset = Convert.ToInt32( fileByteOffset - fileBlock.FileOffset );
        int bytesToCopy = Math.Min( count - bytesRead, fileBlock.Data.Length - blockOffset );
        Buffer.BlockCopy( fileBlock.Data, blockOffset, buffer, offset + bytesRead, bytesToCopy );

        bytesRead += bytesToCopy;
        CurrentOffsetInternal += bytesToCopy;

        if( blockOffset + bytesToCopy >= fileBlock.Data.Length )
        {
          LinkedListNode<FileBlock> currentFirstNode = firstNode;
          firstNode = firstNode.Next;
          if( firstNode != null )
            fileBlock = firstNode.Value;
          m_bufferedData.Remove( currentFirstNode );
        }
      }

      // Refilling here means requests for the next span are already outstanding when Read is next
      // called.
      this.LoadReadBuffer();

      return bytesRead;
    }

    private void LoadReadBuffer()
    {
      ulong nextByteOffset = (ulong)CurrentOffsetInternal;
      ulong reachOffset = nextByteOffset + m_readBufferTargetSize;
      LinkedListNode<FileBlock> firstNode = m_bufferedData.First;

      // Adjust buffer around the current position
      while( nextByteOffset < reachOffset && firstNode != null )
      {
        FileBlock fileBlock = firstNode.Value;

        // A gap before this block, such as one left when a response was shorter than its request,
        // is filled with a request of at most one query size, inserted ahead of the block.
        if( nextByteOffset < fileBlock.FileOffset )
        {
          ulong remainingBytes = Math.Min( m_readBufferQuerySize, fileBlock.FileOffset - nextByteOffset );

          ReadFilePayload readFilePayload = SFtpInternal.SendReadFileRequest( HandleInternal, (long)nextByteOffset, Convert.ToInt32( remainingBytes ) );
          FileBlock fileBlockInserted = new FileBlock( nextByteOffset, readFilePayload );
          m_bufferedData.AddBefore( firstNode, fileBlockInserted );

          nextByteOffset += remainingBytes;
        }
        else
        {
          // A pending block counts as covering a full query size and a received one its actual
          // length, both measured from the current offset inside the block.
          uint totalDataSize = (uint)( ( fileBlock.Data == null ) ? (int)m_readBufferQuerySize : fileBlock.Data.Length );
          uint dataOffset = Convert.ToUInt32( nextByteOffset - fileBlock.FileOffset );

          uint remainingBytes = Math.Max( 0u, totalDataSize - dataOffset );

          nextByteOffset += remainingBytes;

          firstNode = firstNode.Next;
        }
      }

      // The span left past the last block is requested in query-size pieces appended at the end.
      // For example, with query size 32768, target 163840 and an empty list at offset 0, five
      // requests go out at 0, 32768, 65536, 98304 and 131072.
      while( nextByteOffset < reachOffset )
      {
        uint remainingBytes = m_readBufferQuerySize;
        ReadFilePayload payload = SFtpInternal.SendReadFileRequest( HandleInternal, (long)nextByteOffset, (int)remainingBytes );

        FileBlock nextFileBlock = new FileBlock( nextByteOffset, payload );

        // queue
        m_bufferedData.AddLast( nextFileBlock );
        nextByteOffset += remainingBytes;
      }
    }
  }
}
