/*
 * Write-only stream that pipelines SFTP writes over a file handle. Write sends a request at the
 * current offset and queues it, then advances the offset. Write then checks every queued request
 * with ReceiveWriteFileResponse and drops those for which it returns a result. Flush hands each
 * remaining request to ReceiveWriteFileResponse and empties the queue. Close flushes with
 * throwExceptions set to false before calling the base Close.
 */
using System;
using System.Collections.Generic;

using Xceed.SSH.SFtp;

namespace Xceed.SSH.Client
{
  public class SFtpWriteStream : SFtpStream
  {
    public SFtpWriteStream( SFtpClient sftpClient, byte[] handle )
      : this( sftpClient, handle, false )
    {
    }

    public SFtpWriteStream( SFtpClient sftpClient, byte[] handle, bool ownHandle )
      : base( sftpClient, handle, ownHandle, false )
    {
      m_writeRequestResults = new LinkedList<WriteFilePayload>();
    }

    public override void Close()
    {
      if( m_writeRequestResults != null )
      {
        this.Flush( false );
        // Nulling the queue makes a second Close skip the flush.
        m_writeRequestResults = null;
      }

      base.Close();
    }

    public override bool CanRead
    {
      get
      {
        return false;
      }
    }

    public override bool CanWrite
    {
      get
      {
        return true;
      }
    }

    public override void Flush()
    {
      this.Flush( true );
    }

    protected void Flush( bool throwExceptions )
    {
      foreach( WriteFilePayload result in m_writeRequestResults )
      {
        base.SFtpInternal.ReceiveWriteFileResponse( result, true, throwExceptions );
      }

      m_writeRequestResults.Clear();
    }

    public override int Read( byte[] buffer, int offset, int count )
    {
      throw new NotSupportedException();
    }

    public override void Write( byte[] buffer, int offset, int count )
    {
      if( ( buffer == null ) || ( count <= 0 ) )
        return;

      if( base.SFtpClientInternal == null )
        throw new ObjectDisposedException( "SFtpWriteStream" );

      WriteFilePayload request = base.SFtpInternal.SendWriteFileRequest( base.HandleInternal, base.CurrentOffsetInternal, buffer, offset, count );

      m_writeRequestResults.AddLast( request );

      // The offset advances by the full count when the request is sent, before any reply arrives,
      // so the next Write targets the following bytes.
      base.CurrentOffsetInternal += count;

      LinkedListNode<WriteFilePayload> nextNode;
      for( LinkedListNode<WriteFilePayload> node = m_writeRequestResults.First; node != null; node = nextNode )
      {
        // The next node is saved before Remove unlinks the current one, so the loop can continue.
        nextNode = node.Next;
        request = node.Value;

        if( base.SFtpInternal.ReceiveWriteFileResponse( request, false, true ) != null )
        {
          m_writeRequestResults.Remove( node );
        }
      }
    }

    /// <summary>
    /// Requests sent but not yet answered, in send order; null after Close.
    /// </summary>
    private LinkedList<WriteFilePayload> m_writeRequestResults;
  }
}
