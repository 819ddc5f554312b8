// Stand-in for the maker's Xceed.FileSystem library: the item base class, written for this
// project from its callers (SFtpFile, SFtpFolder, SFtpSession).
using System;
using System.IO;

namespace Xceed.FileSystem
{
  /// <summary>
  /// A file or folder. Each public member calls its protected Do* member; an exception thrown
  /// there passes unchanged when it is a FileSystemException or IsPublicException accepts it, and
  /// is wrapped in a FileSystemIOException otherwise.
  /// </summary>
  public abstract class FileSystemItem
  {
    #region Public members

    public string FullName
    {
      get
      {
        return this.Run( () => this.DoFullName );
      }
    }

    public abstract string HostedFullName
    {
      get;
    }

    /// <summary>
    /// Setting the name renames the item.
    /// </summary>
    public string Name
    {
      get
      {
        return this.Run( () => this.DoName );
      }
      set
      {
        this.Run( () => { this.DoName = value; } );
      }
    }

    /// <summary>
    /// Setting an attribute or a date runs inside BeginUpdate/EndUpdate of BatchUpdateable, so the
    /// change is written at once unless the caller's own batch is open.
    /// </summary>
    public FileAttributes Attributes
    {
      get
      {
        return this.Run( () => this.DoAttributes );
      }
      set
      {
        this.RunUpdate( () => { this.DoAttributes = value; } );
      }
    }

    public bool HasCreationDateTime
    {
      get
      {
        return this.Run( () => this.DoHasCreationDateTime );
      }
    }

    public DateTime CreationDateTime
    {
      get
      {
        return this.Run( () => this.DoCreationDateTime );
      }
      set
      {
        this.RunUpdate( () => { this.DoCreationDateTime = value; } );
      }
    }

    public DateTime LastAccessDateTime
    {
      get
      {
        return this.Run( () => this.DoLastAccessDateTime );
      }
      set
      {
        this.RunUpdate( () => { this.DoLastAccessDateTime = value; } );
      }
    }

    public DateTime LastWriteDateTime
    {
      get
      {
        return this.Run( () => this.DoLastWriteDateTime );
      }
      set
      {
        this.RunUpdate( () => { this.DoLastWriteDateTime = value; } );
      }
    }

    public bool Exists
    {
      get
      {
        return this.Run( () => this.DoExists );
      }
    }

    /// <summary>
    /// Null for a root folder.
    /// </summary>
    public AbstractFolder ParentFolder
    {
      get
      {
        return this.Run( () => this.DoParentFolder );
      }
    }

    public AbstractFolder RootFolder
    {
      get
      {
        return this.Run( () => this.DoRootFolder );
      }
    }

    public void Refresh()
    {
      this.Run( () => this.DoRefresh( new FileSystemEventsSession() ) );
    }

    public void Create()
    {
      this.Run( () => this.DoCreate( new FileSystemEventsSession() ) );
    }

    public void Delete()
    {
      this.Run( () => this.DoDelete( new FileSystemEventsSession() ) );
    }

    public abstract bool IsSameAs( FileSystemItem target );

    #endregion

    #region Protected members

    protected abstract FileAttributes DoAttributes { get; set; }

    /// <summary>
    /// True here; a derived class narrows it.
    /// </summary>
    protected virtual bool DoHasCreationDateTime
    {
      get
      {
        return true;
      }
    }

    protected abstract DateTime DoCreationDateTime { get; set; }

    protected abstract DateTime DoLastAccessDateTime { get; set; }

    protected abstract DateTime DoLastWriteDateTime { get; set; }

    protected abstract bool DoExists { get; }

    protected abstract string DoFullName { get; }

    protected abstract string DoName { get; set; }

    protected abstract AbstractFolder DoParentFolder { get; }

    protected abstract AbstractFolder DoRootFolder { get; }

    /// <summary>
    /// The batch that attribute and date setters run in; may be null.
    /// </summary>
    protected abstract IBatchUpdateable BatchUpdateable { get; }

    protected abstract void DoRefresh( FileSystemEventsSession session );

    protected abstract void DoCreate( FileSystemEventsSession session );

    protected abstract void DoDelete( FileSystemEventsSession session );

    protected abstract bool IsPathRooted( string path );

    /// <summary>
    /// Tells whether an exception thrown by a Do* member may reach the user unwrapped.
    /// </summary>
    protected abstract bool IsPublicException( Exception exception );

    #endregion

    #region Private members

    private protected T Run<T>( Func<T> action )
    {
      try
      {
        return action();
      }
      catch( Exception exception ) when( !( exception is FileSystemException ) && !this.IsPublicException( exception ) )
      {
        throw new FileSystemIOException( this, exception );
      }
    }

    private protected void Run( Action action )
    {
      this.Run( () => { action(); return true; } );
    }

    private void RunUpdate( Action action )
    {
      this.Run( () =>
      {
        IBatchUpdateable batch = this.BatchUpdateable;

        if( batch != null )
          batch.BeginUpdate();

        try
        {
          action();
        }
        finally
        {
          if( batch != null )
            batch.EndUpdate();
        }
      } );
    }

    #endregion
  }
}
