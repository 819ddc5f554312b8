/*
 * Base class for streams over an SFTP file handle: it keeps the client, its SFtp object, the
 * handle and a local position that Seek moves. Length asks the server for the handle's size
 * attribute, and Seek clamps each new position to that size. Close releases the handle through the
 * client only when the stream owns it, then drops the client reference.
 */
using System;
using System.IO;
using Xceed.SSH.SFtp;
using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  public abstract class SFtpStream : Stream
  {
    #region private data
    /// <summary>
    /// Decides whether Close closes the handle on the server; the two-argument constructor passes
    /// false.
    /// </summary>
    private bool m_ownHandle;
    #endregion

    #region protected data

    protected bool CanSeekInternal;
    /// <summary>
    /// Byte position kept locally; within this class only Seek changes it.
    /// </summary>
    protected long CurrentOffsetInternal;
    protected SFtpClient SFtpClientInternal;
    protected Xceed.SSH.SFtp.SFtp SFtpInternal;
    protected byte[] HandleInternal;

    #endregion

    /// <summary>
    /// A handle passed here is borrowed, so it is not closed by this stream, and the stream reports
    /// itself as seekable.
    /// </summary>
    public SFtpStream( SFtpClient sftpClient, byte[] handle )
      : this( sftpClient, handle, false, true )
    {
    }

    public SFtpStream( SFtpClient sftpClient, byte[] handle, bool ownHandle, bool canSeek )
    {
      try
      {
        m_ownHandle = ownHandle;

        CanSeekInternal = canSeek;
        SFtpClientInternal = sftpClient;
        SFtpInternal = sftpClient.SFtp;
        HandleInternal = handle;
      }
      catch
      {
        // An owned handle is closed if setup fails, so it is not left open; with a null client,
        // reading sftpClient.SFtp throws and there is nothing to close the handle through.
        if( ( ownHandle == true ) && ( sftpClient != null ) )
          sftpClient.CloseHandle( handle );

        throw;
      }
    }
 
    public override void Close()
    {
      // Only an owned handle is closed; a borrowed handle stays open for its owner. A second close
      // finds the handle closed already.
      if( m_ownHandle && ( SFtpClientInternal != null ) )
      {
        SFtpClientInternal.CloseHandle( HandleInternal );
        HandleInternal = null;
      }

      // The client reference is dropped even for a borrowed handle, so SFtpClient reads null after
      // Close, while Handle still returns the borrowed bytes.
      SFtpClientInternal = null;

      base.Close();
    }

    protected long ObtainLength()
    {
      return ObtainLength( false );
    }

    /// <summary>
    /// Returns -1 when the server reports no size or, unless throwExceptions is true, when the
    /// query fails, which includes a call made after Close nulls the client. Length uses the quiet
    /// form, so it can return -1.
    /// </summary>
    protected long ObtainLength( bool throwExceptions )
    {
      long length = -1;

      try
      {
        Attrs attributes = SFtpClientInternal.GetHandleAttributes( HandleInternal, SFtpConstants.ValidAttributeFlags.Size );
        if( ( attributes != null ) && ( attributes.Size != null ) )
        {
          length = attributes.Size.Value;
        }
      }
      catch
      {
        if( throwExceptions )
          throw;
      }

      return length;
    }

    #region public properties

    public override bool CanSeek
    {
      get
      {
        return this.CanSeekInternal;
      }
    }

    public override long Length
    {
      get
      {
        return ObtainLength();
      }
    }

    /// <summary>
    /// Setting Position is a seek from the start, so negative values become 0 and values past the
    /// end stop at the length.
    /// </summary>
    public override long Position
    {
      get
      {
        return CurrentOffsetInternal;
      }
      set
      {
        Seek( value, SeekOrigin.Begin );
      }
    }

    #endregion

    /// <summary>
    /// Each call queries the server for the length first, and failing to get it turns into
    /// NotSupportedException.
    /// </summary>
    [System.Diagnostics.CodeAnalysis.SuppressMessage( "Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes" )]
    public override long Seek( long offset, SeekOrigin origin )
    {
      ulong totalLength;
      ulong newPosition = 0;
      ulong currentPosition = ( ulong )CurrentOffsetInternal;

      try
      {
        // A length of -1 cast to ulong becomes a huge value, so no clamping applies in that case,
        // and seeking from the end is refused.
        totalLength = ( ulong )ObtainLength( true );
      }
      catch( Exception ex )
      {
        throw new NotSupportedException( "Cannot obtain stream length. It is needed in order to Seek()", ex );
      }
      

      // Positions before the start clamp to 0; every result is clamped to the file length, so
      // seeking past the end stops at the end.
      if( origin == SeekOrigin.Begin )
      {
        if( offset < 0 )
           offset = 0;

        newPosition = ( ulong )offset;
      }
      else if( origin == SeekOrigin.Current )
      {
        if( offset < 0 )
        {
          // Moving before the start stops at the start, as a negative absolute offset does.
          newPosition = ( ( ulong )( -offset ) > currentPosition ) ? 0 : currentPosition - ( ulong )( -offset );
        }
        else
        {
          // For example, at position 90 in a 100-byte file, Seek(20, Current) gives 110, which the
          // final check clamps to 100.
          newPosition = currentPosition + ( ulong )( offset );
        }
      }
      else if( origin == SeekOrigin.End )
      {
        if( ( long )totalLength < 0 )
          throw new NotSupportedException( "Cannot obtain stream length. It is needed in order to Seek()" );

        if( offset < 0 )
        {
          // For example, with a length of 100, Seek(-30, End) gives 70 and Seek(-150, End) gives
          // 0.
          newPosition = ( ( ulong )( -offset ) > totalLength ) ? 0 : totalLength - ( ulong )( -offset );
        }
        else
        {
          newPosition = totalLength + ( ulong )( offset );
        }
      }
      else
      {
        throw new ArgumentException( "Invalid value", "origin" );
      }

      if( newPosition > totalLength )
        newPosition = totalLength;

      CurrentOffsetInternal = ( long )newPosition;

      return CurrentOffsetInternal;
    }

    public override void SetLength( long value )
    {
      // The length can't be changed through this stream.
      throw new NotSupportedException();
    }

    public byte[] Handle
    {
      get
      {
        return this.HandleInternal;
      }
    }

    public bool OwnsHandle
    {
      get
      {
        return m_ownHandle;
      }
    }

    public SFtpClient SFtpClient
    {
      get
      {
        return this.SFtpClientInternal;
      }
    }

    public Xceed.SSH.SFtp.SFtp SFtp
    {
      get
      {
        return this.SFtpInternal;
      }
    }

  }
}
