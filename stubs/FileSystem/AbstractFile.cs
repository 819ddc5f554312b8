// Stand-in for the maker's Xceed.FileSystem library: the file base class, written for this
// project from its callers (SFtpFile, PuTTYPrivateKeyFile).
using System.IO;

namespace Xceed.FileSystem
{
  /// <summary>
  /// A file: size, streams and copy. The streams are opened with the share mode given by
  /// GetAutomaticReadFileShare/GetAutomaticWriteFileShare.
  /// </summary>
  public abstract class AbstractFile : FileSystemItem
  {
    #region Public members

    public long Size
    {
      get
      {
        return this.Run( () => this.DoSize );
      }
    }

    public Stream OpenRead()
    {
      return this.Run( () => this.DoOpenRead( new FileSystemEventsSession(), this.GetAutomaticReadFileShare(), FileOptions.None ) );
    }

    /// <summary>
    /// Opens the file for writing; overwrite false appends.
    /// </summary>
    public Stream OpenWrite( bool overwrite )
    {
      return this.Run( () => this.DoOpenWrite( new FileSystemEventsSession(), overwrite, this.GetAutomaticWriteFileShare(), FileOptions.None ) );
    }

    /// <summary>
    /// Creates the file, or empties it, and opens it for writing.
    /// </summary>
    public Stream CreateWrite()
    {
      return this.Run( () => this.DoCreateWrite( new FileSystemEventsSession(), this.GetAutomaticWriteFileShare(), FileOptions.None ) );
    }

    /// <summary>
    /// Copies this file's data into destination, which the destination validates first.
    /// </summary>
    public void CopyTo( AbstractFile destination, bool replaceExistingFiles )
    {
      this.Run( () =>
      {
        FileSystemEventsSession session = new FileSystemEventsSession();
        bool destinationExists;

        destination.ValidateDoCopyToContextAsDestination( this, this.DoExists, replaceExistingFiles, out destinationExists );

        using( Stream sourceStream = this.DoOpenRead( session, this.GetAutomaticReadFileShare(), FileOptions.None ) )
        using( Stream destinationStream = destinationExists
          ? destination.DoOpenWrite( session, true, destination.GetAutomaticWriteFileShare(), FileOptions.None )
          : destination.DoCreateWrite( session, destination.GetAutomaticWriteFileShare(), FileOptions.None ) )
        {
          sourceStream.CopyTo( destinationStream, this.GetStreamBufferSize( session, sourceStream, destinationStream, destination ) );
        }
      } );
    }

    #endregion

    #region Protected members

    protected abstract long DoSize { get; }

    /// <summary>
    /// Checks, on the destination, that source may be copied onto it.
    /// </summary>
    protected abstract void ValidateDoCopyToContextAsDestination( FileSystemItem source, bool sourceExists, bool replaceExistingFiles, out bool destinationExists );

    /// <summary>
    /// The source must exist and differ from the destination; an existing destination (asked only
    /// when checkDestinationExists is true) must be replaceable.
    /// </summary>
    protected static void ValidateDoCopyToContextAsDestination( FileSystemItem source, bool sourceExists, AbstractFile destination, bool replaceExistingFiles, bool checkDestinationExists, out bool destinationExists )
    {
      if( !sourceExists )
        throw new FileSystemIOException( "The source file does not exist.", source, null );

      if( destination.IsSameAs( source ) )
        throw new FileSystemIOException( "A file cannot be copied onto itself.", destination, null );

      destinationExists = checkDestinationExists && destination.Exists;

      if( destinationExists && !replaceExistingFiles )
        throw new FileSystemIOException( "The destination file already exists.", destination, null );
    }

    protected abstract Stream DoOpenRead( FileSystemEventsSession session, FileShare share, FileOptions fileOptions );

    protected abstract Stream DoOpenWrite( FileSystemEventsSession session, bool overwrite, FileShare share, FileOptions fileOptions );

    protected abstract Stream DoCreateWrite( FileSystemEventsSession session, FileShare share, FileOptions fileOptions );

    /// <summary>
    /// The buffer size CopyTo uses.
    /// </summary>
    protected abstract int GetStreamBufferSize( FileSystemEventsSession session, Stream sourceStream, Stream destinationStream, FileSystemItem destinationFile );

    protected abstract FileShare GetAutomaticReadFileShare();

    protected abstract FileShare GetAutomaticWriteFileShare();

    #endregion
  }
}
