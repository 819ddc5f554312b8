// Stand-in for the maker's Xceed.FileSystem library: its exceptions, written for this project
// from their callers (SFtpFile, SFtpFolder, SFtpReadStream).
using System;
using System.IO;

namespace Xceed.FileSystem
{
  public class FileSystemException : Exception
  {
    public FileSystemException( string message )
      : base( message )
    {
    }

    protected FileSystemException( string message, Exception inner )
      : base( message, inner )
    {
    }
  }

  /// <summary>
  /// The state of a file-system object is not the expected one.
  /// </summary>
  public class FileSystemInternalException : FileSystemException
  {
    public FileSystemInternalException( string message )
      : base( message )
    {
    }
  }

  /// <summary>
  /// An I/O operation on Item failed.
  /// </summary>
  public class FileSystemIOException : FileSystemException
  {
    protected FileSystemItem ItemInternal;

    public FileSystemIOException( FileSystemItem item, Exception inner )
      : this( string.Format( "An I/O error occurred on '{0}'.", item.FullName ), item, inner )
    {
    }

    public FileSystemIOException( string message, FileSystemItem item, Exception inner )
      : base( message, inner )
    {
      this.ItemInternal = item;
    }

    public FileSystemItem Item
    {
      get
      {
        return this.ItemInternal;
      }
    }
  }

  public class ItemAccessDeniedException : FileSystemIOException
  {
    public ItemAccessDeniedException( string message, FileSystemItem item, Exception inner )
      : base( message, item, inner )
    {
    }
  }

  /// <summary>
  /// The server does not support the requested share mode.
  /// </summary>
  public class UnsupportedFileLockException : FileSystemIOException
  {
    public UnsupportedFileLockException( FileShare share, FileSystemItem item, Exception inner )
      : base( string.Format( "The share mode '{0}' is not supported for '{1}'.", share, item.FullName ), item, inner )
    {
    }
  }
}
