// Stand-in for the maker's Xceed.Utils library: stream helpers (Xceed.Utils.Streams), written for
// this project from its callers (SFtpSession, SFtpPacketIOManager).
using System;
using System.IO;

namespace Xceed.Utils.Streams
{
  /// <summary>
  /// A stream that forwards every call to an inner stream, and closes it when closed.
  /// </summary>
  public class PassThroughStream : Stream
  {
    protected Stream InnerStreamInternal;

    public PassThroughStream( Stream innerStream )
    {
      this.InnerStreamInternal = innerStream;
    }

    /// <summary>
    /// The first stream of type T met going from stream through the inner streams of
    /// PassThroughStreams; null when there is none.
    /// </summary>
    public static T Find<T>( Stream stream ) where T : Stream
    {
      while( !( stream is T ) )
      {
        PassThroughStream passThrough = stream as PassThroughStream;

        if( passThrough == null )
          return null;

        stream = passThrough.InnerStreamInternal;
      }

      return ( T )stream;
    }

    public override bool CanRead
    {
      get
      {
        return this.InnerStreamInternal.CanRead;
      }
    }

    public override bool CanSeek
    {
      get
      {
        return this.InnerStreamInternal.CanSeek;
      }
    }

    public override bool CanWrite
    {
      get
      {
        return this.InnerStreamInternal.CanWrite;
      }
    }

    public override long Length
    {
      get
      {
        return this.InnerStreamInternal.Length;
      }
    }

    public override long Position
    {
      get
      {
        return this.InnerStreamInternal.Position;
      }
      set
      {
        this.InnerStreamInternal.Position = value;
      }
    }

    public override void Flush()
    {
      this.InnerStreamInternal.Flush();
    }

    public override int Read( byte[] buffer, int offset, int count )
    {
      return this.InnerStreamInternal.Read( buffer, offset, count );
    }

    public override long Seek( long offset, SeekOrigin origin )
    {
      return this.InnerStreamInternal.Seek( offset, origin );
    }

    public override void SetLength( long value )
    {
      this.InnerStreamInternal.SetLength( value );
    }

    public override void Write( byte[] buffer, int offset, int count )
    {
      this.InnerStreamInternal.Write( buffer, offset, count );
    }

    protected override void Dispose( bool disposing )
    {
      if( disposing )
        this.InnerStreamInternal.Dispose();

      base.Dispose( disposing );
    }
  }

  /// <summary>
  /// A read-only view of the next Length bytes of an inner stream; past them, Read returns 0. A
  /// window left before its end leaves the rest unread in the inner stream.
  /// </summary>
  public class WindowStream : Stream
  {
    protected Stream InnerStreamInternal;
    protected long LengthInternal;
    protected long PositionInternal;
    protected bool TransientInternal;

    public WindowStream( Stream inner, int length )
    {
      this.InnerStreamInternal = inner;
      this.LengthInternal = length;
    }

    /// <summary>
    /// When true, closing the window leaves the inner stream open.
    /// </summary>
    public bool Transient
    {
      set
      {
        this.TransientInternal = value;
      }
    }

    public override bool CanRead
    {
      get
      {
        return true;
      }
    }

    public override bool CanSeek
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
        return false;
      }
    }

    public override long Length
    {
      get
      {
        return this.LengthInternal;
      }
    }

    /// <summary>
    /// The number of bytes read from the window.
    /// </summary>
    public override long Position
    {
      get
      {
        return this.PositionInternal;
      }
      set
      {
        throw new NotSupportedException();
      }
    }

    public override void Flush()
    {
    }

    public override int Read( byte[] buffer, int offset, int count )
    {
      long remaining = this.LengthInternal - this.PositionInternal;

      if( count > remaining )
        count = ( int )remaining;

      if( count <= 0 )
        return 0;

      int read = this.InnerStreamInternal.Read( buffer, offset, count );
      this.PositionInternal += read;

      return read;
    }

    public override long Seek( long offset, SeekOrigin origin )
    {
      throw new NotSupportedException();
    }

    public override void SetLength( long value )
    {
      throw new NotSupportedException();
    }

    public override void Write( byte[] buffer, int offset, int count )
    {
      throw new NotSupportedException();
    }

    protected override void Dispose( bool disposing )
    {
      if( disposing && !this.TransientInternal )
        this.InnerStreamInternal.Dispose();

      base.Dispose( disposing );
    }
  }
}
