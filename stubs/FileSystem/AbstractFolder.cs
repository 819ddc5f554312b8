// Stand-in for the maker's Xceed.FileSystem library: the folder base class, written for this
// project from its callers (SFtpFolder).
using System;
using System.Linq;

namespace Xceed.FileSystem
{
  /// <summary>
  /// A folder: its children, and a file or folder in it by relative name.
  /// </summary>
  public abstract class AbstractFolder : FileSystemItem
  {
    #region Public members

    public bool IsRoot
    {
      get
      {
        return this.Run( () => this.DoIsRoot );
      }
    }

    public FileSystemItem[] GetItems()
    {
      return this.Run( () => this.DoGetChildItems( new FileSystemEventsSession() ) );
    }

    public AbstractFile[] GetFiles()
    {
      return this.GetItems().OfType<AbstractFile>().ToArray();
    }

    public AbstractFolder[] GetFolders()
    {
      return this.GetItems().OfType<AbstractFolder>().ToArray();
    }

    /// <summary>
    /// The file fileName (relative) in this folder; it need not exist.
    /// </summary>
    public AbstractFile GetFile( string fileName )
    {
      if( this.IsPathRooted( fileName ) )
        throw new ArgumentException( "The name must be relative to the folder.", "fileName" );

      return this.Run( () => this.DoGetFile( new FileSystemEventsSession(), fileName ) );
    }

    /// <summary>
    /// The folder folderName (relative) in this folder; it need not exist.
    /// </summary>
    public AbstractFolder GetFolder( string folderName )
    {
      if( this.IsPathRooted( folderName ) )
        throw new ArgumentException( "The name must be relative to the folder.", "folderName" );

      return this.Run( () => this.DoGetFolder( new FileSystemEventsSession(), folderName ) );
    }

    #endregion

    #region Protected members

    protected abstract bool DoIsRoot { get; }

    protected abstract FileSystemItem[] DoGetChildItems( FileSystemEventsSession session );

    protected abstract AbstractFile DoGetFile( FileSystemEventsSession session, string fileName );

    protected abstract AbstractFolder DoGetFolder( FileSystemEventsSession session, string folderName );

    #endregion
  }
}
