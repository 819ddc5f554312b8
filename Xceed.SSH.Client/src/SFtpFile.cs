/*
 * Represents one remote file reached through an SFtpSession, resolving its path into parent
 * folder, name and full name at construction and caching the server's attributes in one Attrs
 * record. Getters for size, times and attributes ask the server only when the cached field is
 * missing, and merge the answer with pending local changes through
 * SFtpSession.KeepStagedAttributes. Setters only change the cache and mark the touched fields in
 * ForcedValidAttributeFlags; EndUpdate sends those fields when the last nested BeginUpdate is
 * closed. Opening, creating, deleting and renaming go straight to the session's SFtpClient, with
 * SSH failures wrapped in file-system exceptions.
 */
using System;
using System.IO;

using Xceed.FileSystem;
using Xceed.SSH.Core;
using Xceed.SSH.Protocols;
using Xceed.SSH.SFtp;
using Xceed.Utils.Paths;
using Xceed.Utils.Streams;

namespace Xceed.SSH.Client
{


  /// <summary>
  /// SFTP implementation of the FileSystem.IFile interface.
  /// </summary>
  public class SFtpFile:
    FileSystem.AbstractFile,
    FileSystem.IBatchUpdateable
  {
    #region Private fields

    /// <summary>
    /// Set once in a constructor after a null check and never reassigned; its SFtpClient serves
    /// every remote call this file makes.
    /// </summary>
    SFtpSession m_sftpSession;

    /// <summary>
    /// The rename setter keeps this folder and rebuilds m_fullName from it, so it must stay the
    /// folder the file lives in.
    /// </summary>
    string m_parentFolder;
    string m_fullName;
    string m_name;

    /// <summary>
    /// A null field here means unknown and makes the matching getter fetch from the server;
    /// ForcedValidAttributeFlags marks fields changed locally and not yet written.
    /// </summary>
    Attrs m_info;
    /// <summary>
    /// Nesting depth of BeginUpdate calls; while it is above zero DoRefresh(session) leaves the
    /// cache alone.
    /// </summary>
    long m_references;

    #endregion

    #region Constructor

    /// <summary>
    /// Resolves fullName on the server with GetRealPath, which also returns the item's attributes.
    /// None and Unknown are accepted, so a file not yet created can be represented, while a folder
    /// or other existing type is refused. A resolved path with no name part is rejected.
    /// </summary>
    public SFtpFile( SFtpSession session, string fullName )
    {
      if( session == null )
        throw new ArgumentNullException( "session" );

      if( fullName == null )
        throw new ArgumentNullException( "fullName" );

      if( fullName.Length == 0 )
        throw new ArgumentException( "Invalid filename.", "fullName" );

      // Store properties
      this.m_sftpSession = session;

      // Retrieve full-name and item's info from SFtpClient
      Attrs info;
      string realPath = session.SFtpClient.GetRealPath( fullName, out info );

      // Make sure the current item can be represented as a file
      if( info.Type != SFtpConstants.ItemType.None
        && info.Type != SFtpConstants.ItemType.File
        && info.Type != SFtpConstants.ItemType.Unknown )
      {
        throw new FileSystemException( string.Format(
          "SFtpFile: Can't represent '{0}' as a file because it already exists as a '{1}'.",
          fullName, info.Type ) );
      }

      // Set informations
      info.Type = SFtpConstants.ItemType.File;

      // Project FileSystemPath into SFtpPath
      this.m_fullName = SFtpSession.ComputeFullName( realPath, out this.m_parentFolder, out this.m_name, false );

      // Check for invalid path
      if( string.IsNullOrEmpty( this.m_name ) )
        throw new ArgumentException( "Invalid filename.", "fullName" );

      // Caches the fetched attributes and drops any staged flags, so a new instance starts with
      // nothing pending.
      this.DoRefresh( info );
    }

    /// <summary>
    /// Create a new instance of the SFtpFile class and initialize the instance.
    /// </summary>
    /// <param name="session">The SFtpSession instance this file belongs to.</param>
    /// <param name="parentFolder">The parent folder's path.</param>
    /// <param name="name">The file name.</param>
    /// <param name="info">The file's information.</param>
    internal SFtpFile(
      SFtpSession session,
      string parentFolder, string name,
      Attrs info
      )
    {
      // Check if parameters are valids
      if( session == null )
        throw new ArgumentNullException( "session" );

      if( parentFolder == null )
        throw new ArgumentNullException( "parentFolder" );

      if( name == null )
        throw new ArgumentNullException( "name" );

      this.m_sftpSession = session;

      this.m_name = name;

      this.m_parentFolder = parentFolder;

      // Normalizes m_parentFolder in place to one leading separator and no trailing one, then
      // appends the name; with separator '\', parent "\docs\" and name "a.txt" give parent "\docs"
      // and full name "\docs\a.txt", and an empty parent gives "\" and "\a.txt".
      this.m_fullName = SFtpSession.ComputeFullName( ref this.m_parentFolder, name, false );

      // Uses attributes the caller already holds, so this constructor makes no server call.
      this.DoRefresh( info );
    }
    #endregion

    #region Overridden Methods

    /// <seealso cref="AbstractFile.HostedFullName"/>
    public override string HostedFullName
    {
      get
      {
        return this.m_sftpSession.ComputeHostedFullName( this );
      }
    }

    #region Public properties

    public SFtpSession Session
    {
      get
      {
        return this.m_sftpSession;
      }
    }

    #endregion

    #region Protected properties

    protected override FileAttributes DoAttributes
    {
      get
      {
        // Fetches only when the attribute bits are unknown. If the server returns nothing, Normal
        // is reported without caching, so the next read tries again.
        if( !m_info.FileAttributes.HasValue )
        {
          Attrs info = this.m_sftpSession.SFtpClient.GetFileAttributes( m_fullName, SFtpSession.DefaultSFtpAttributes );
          if( info != null )
          {
            this.m_info = SFtpSession.KeepStagedAttributes( info, this.m_info );
          }
          else
          {
            return FileAttributes.Normal;
          }
        }

        // When the cached valid flags lack FileAttributes, the conversion gives zero rather than
        // Normal for a file.
        return SFtpSession.ToFileSystemFileAttributes( this.m_info );
      }

      set
      {
        // The conversion keeps only ReadOnly, Hidden, System, Archive, SparseFile, Compressed and
        // Encrypted; flags such as Directory or Temporary are dropped.
        SFtpConstants.FileAttributeBits remoteAttributes = SFtpSession.ToSFtpFileAttributes( value );

        // Only a real change is staged, so assigning the current value leaves nothing pending; an
        // unknown cached value always counts as a change.
        if( this.m_info.FileAttributes != remoteAttributes )
        {
          this.m_info.FileAttributes = remoteAttributes;
          // The conversion back reads ValidFileAttributes.Value, so a default mask is supplied
          // when none is known.
          this.m_info.ValidFileAttributes = this.m_info.ValidFileAttributes ?? SFtpSession.DefaultValidFileAttributes;
          // Marks the field for EndUpdate to write, and makes KeepStagedAttributes keep this value
          // over later fetches.
          this.m_info.ForcedValidAttributeFlags = this.m_info.ForcedValidAttributeFlags.GetValueOrDefault() | SFtpConstants.ValidAttributeFlags.FileAttributes;
        }
      }
    }

    /// <summary>
    /// Creation time is reported only when the server's protocol version is at least SFtpVersion6
    /// and the base class also allows it.
    /// </summary>
    protected override bool DoHasCreationDateTime
    {
      get
      {
        // Use >= to include revision protocol versions
        return ( m_sftpSession.SFtpClient.SFtpServerProtocolVersion >= Constants.SFtpVersion6 ) && base.DoHasCreationDateTime;
      }
    }


    protected override DateTime DoCreationDateTime
    {
      get
      {
        // A successful fetch that carries no creation time caches DateTime.MinValue, so the server
        // isn't asked again until a refresh; a failed fetch returns MinValue without caching.
        if( !m_info.CreateDateTime.HasValue )
        {
          Attrs info = this.m_sftpSession.SFtpClient.GetFileAttributes( m_fullName, SFtpSession.DefaultSFtpAttributes );
          if( info != null )
          {
            this.m_info = SFtpSession.KeepStagedAttributes( info, this.m_info );
            if( !m_info.CreateDateTime.HasValue )
              this.m_info.CreateDateTime = DateTime.MinValue;
          }
          else
          {
            return DateTime.MinValue;
          }
        }
        return this.m_info.CreateDateTime.Value;
      }

      set
      {
        this.m_info.CreateDateTime = value;
        // Unlike the attributes setter, the time setters stage the value even when it equals the
        // cached one; only CreateTime is tested by KeepStagedAttributes.
        this.m_info.ForcedValidAttributeFlags = this.m_info.ForcedValidAttributeFlags.GetValueOrDefault() | SFtpConstants.ValidAttributeFlags.CreateTime | SFtpConstants.ValidAttributeFlags.CreateTime64Bits;
      }
    }

    protected override DateTime DoLastAccessDateTime
    {
      get
      {
        // Same lazy fetch as the creation time, caching DateTime.MinValue when the server omits
        // the access time.
        if( !m_info.AccessDateTime.HasValue )
        {
          Attrs info = this.m_sftpSession.SFtpClient.GetFileAttributes( m_fullName, SFtpSession.DefaultSFtpAttributes );
          if( info != null )
          {
            this.m_info = SFtpSession.KeepStagedAttributes( info, this.m_info );
            if( !m_info.AccessDateTime.HasValue )
              this.m_info.AccessDateTime = DateTime.MinValue;
          }
          else
          {
            return DateTime.MinValue;
          }
        }
        return this.m_info.AccessDateTime.Value;
      }

      set
      {
        this.m_info.AccessDateTime = value;
        this.m_info.ForcedValidAttributeFlags = this.m_info.ForcedValidAttributeFlags.GetValueOrDefault() | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.AccessTime64Bits;
      }
    }

    protected override DateTime DoLastWriteDateTime
    {
      get
      {
        // Same lazy fetch, caching DateTime.MinValue when the server omits the modify time.
        if( !m_info.ModifyDateTime.HasValue )
        {
          Attrs info = this.m_sftpSession.SFtpClient.GetFileAttributes( m_fullName, SFtpSession.DefaultSFtpAttributes );
          if( info != null )
          {
            this.m_info = SFtpSession.KeepStagedAttributes( info, this.m_info );
            if( !m_info.ModifyDateTime.HasValue )
              this.m_info.ModifyDateTime = DateTime.MinValue;
          }
          else
          {
            return DateTime.MinValue;
          }
        }
        return this.m_info.ModifyDateTime.Value;
      }

      set
      {
        this.m_info.ModifyDateTime = value;
        this.m_info.ForcedValidAttributeFlags = this.m_info.ForcedValidAttributeFlags.GetValueOrDefault() | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.ModifyTime64Bits;
      }
    }

    protected override bool DoExists
    {
      get
      {
        // SSH failures become FileSystemIOException; any other exception is read as the file not
        // existing.
        try
        {
          return this.m_sftpSession.SFtpClient.FileExists( this.m_fullName );
        }
        catch( SSHException e )
        {
          throw new FileSystemIOException( this, e );
        }
        catch
        {
          return false;
        }
      }
    }

    protected override string DoFullName
    {
      get
      {
        return this.m_fullName;
      }
    }

    protected override string DoName
    {
      get
      {
        return this.m_name;
      }

      // The file is renamed on the server only when it exists there; otherwise just the local name
      // changes and a later create uses it. The new path joins the parent and value without
      // resolution: parent "\docs" and "b.txt" give "\docs\b.txt", and root "\" gives "\b.txt".
      set
      {
        try
        {
          // Get the SFtpclient to make a Real path
          SFtpClient client = this.m_sftpSession.SFtpClient;
          string newFullName = m_parentFolder.TrimEnd( System.IO.Path.DirectorySeparatorChar ) + System.IO.Path.DirectorySeparatorChar + value;

          if( client.FileExists( this.m_fullName ) )
            client.RenameItem( this.m_fullName, newFullName );

          // The fields change only after the rename succeeded, so a failed rename leaves the
          // object on its old path.
          this.m_name = value;
          this.m_fullName = newFullName;
        }
        catch( SSHException e )
        {
          throw new FileSystemIOException( "An error occurred while renaming a file.", this, e );
        }
      }
    }

    protected override long DoSize
    {
      get
      {
        // -1 stands for an unknown size: it is cached when the server answered without a size and
        // returned uncached when the server gave nothing.
        if( !m_info.Size.HasValue )
        {
          Attrs info = this.m_sftpSession.SFtpClient.GetFileAttributes( m_fullName, SFtpSession.DefaultSFtpAttributes );
          if( info != null )
          {
            this.m_info = SFtpSession.KeepStagedAttributes( info, this.m_info );
            if( !m_info.Size.HasValue )
              this.m_info.Size = -1;
          }
          else
          {
            return -1;
          }
        }
        return this.m_info.Size.Value;
      }
    }

    protected override FileSystem.AbstractFolder DoParentFolder
    {
      get
      {
        // A new folder object is built on each read.
        return new SFtpFolder( this.m_sftpSession, this.m_parentFolder );
      }
    }

    protected override FileSystem.AbstractFolder DoRootFolder
    {
      get
      {
        return new SFtpFolder( this.m_sftpSession, System.IO.Path.DirectorySeparatorChar.ToString() );
      }
    }

    protected override FileSystem.IBatchUpdateable BatchUpdateable
    {
      get
      {
        return this;
      }
    }

    #endregion

    /// <summary>
    /// Static, so one override is shared by every SFtpFile; null falls back to Read, Write and
    /// Delete sharing.
    /// </summary>
    static System.Nullable<System.IO.FileShare> mg_defaultReadFileShare;
    public static System.IO.FileShare DefaultAutomaticReadFileShare
    {
      get
      {
        return mg_defaultReadFileShare ?? ( System.IO.FileShare.Read | System.IO.FileShare.Write | System.IO.FileShare.Delete );
      }
    }

    /// <summary>
    /// Passing null restores the default share mode.
    /// </summary>
    public static void SetDefaultAutomaticReadFileShare( System.Nullable<System.IO.FileShare> share )
    {
      mg_defaultReadFileShare = share;
    }

    /// <summary>
    /// Static write-side counterpart of the read share override, with the same default.
    /// </summary>
    static System.Nullable<System.IO.FileShare> mg_defaultWriteFileShare;
    public static System.IO.FileShare DefaultAutomaticWriteFileShare
    {
      get
      {
        return mg_defaultWriteFileShare ?? ( System.IO.FileShare.Read | System.IO.FileShare.Write | System.IO.FileShare.Delete );
      }
    }

    public static void SetDefaultAutomaticWriteFileShare( System.Nullable<System.IO.FileShare> share )
    {
      mg_defaultWriteFileShare = share;
    }

    #region Private methods

    /// <summary>
    /// Skipped inside a batch update, since replacing the cache would discard staged changes before
    /// EndUpdate writes them.
    /// </summary>
    protected override void DoRefresh( FileSystemEventsSession session )
    {
      if( m_references > 0 ) return;

      // Retrieve informations
      Attrs info = this.m_sftpSession.SFtpClient.GetFileAttributes( m_fullName, SFtpSession.DefaultSFtpAttributes );

      this.DoRefresh( info );
    }

    /// <summary>
    /// A non-null info replaces the cache and drops all staged flags; null clears the cache in
    /// place, or creates one, and keeps only the File type, so every getter fetches again.
    /// </summary>
    protected void DoRefresh( Attrs info )
    {
      if( info != null )
      {
        this.m_info = info;
        this.m_info.ForcedValidAttributeFlags = null;
      }
      else
      {
        // Clear informations
        if( this.m_info == null )
          this.m_info = new Attrs();
        else
          this.m_info.Clear();

        // Update informations
        this.m_info.Type = SFtpConstants.ItemType.File;
      }
    }

    /// <summary>
    /// The cached attributes, staged ones included, are passed to CreateFile after Type is set to
    /// File.
    /// </summary>
    protected override void DoCreate( FileSystemEventsSession session )
    {
      try
      {
        // Update attributes
        m_info.Type = SFtpConstants.ItemType.File;

        // Create the file
        this.m_sftpSession.SFtpClient.CreateFile( m_fullName, m_info );
      }
      catch( SSHException e )
      {
        throw new FileSystemIOException( "An error occurred while creating a file.", this, e );
      }
    }

    /// <summary>
    /// The cache is cleared only after RemoveFile succeeded; a failure leaves it as it was.
    /// </summary>
    protected override void DoDelete( FileSystemEventsSession session )
    {
      try
      {
        this.m_sftpSession.SFtpClient.RemoveFile( m_fullName );

        // Clear informations
        this.m_info.Clear();
      }
      catch( SSHException e )
      {
        throw new FileSystemIOException( "An error occurred while deleting a file.", this, e );
      }
    }

    protected override void ValidateDoCopyToContextAsDestination( FileSystemItem source, bool sourceExists, bool replaceExistingFiles, out bool destinationExists )
    {
      FileSystem.AbstractFile.ValidateDoCopyToContextAsDestination( source, sourceExists, this, replaceExistingFiles, true, out destinationExists );
    }

    /// <summary>
    /// Only SFtpStatusResponseException is translated here; any other exception from the client
    /// passes through unchanged.
    /// </summary>
    protected override Stream DoOpenRead( FileSystemEventsSession session, FileShare share, FileOptions fileOptions )
    {
      SFtpStream sftpStream = null;

      try
      {
        // A server that doesn't support the requested share mode returns OperationUnsupported,
        // which is reported as an unsupported lock. Other status errors become access-denied.
        sftpStream = this.m_sftpSession.SFtpClient.OpenReadStream( m_fullName, share, true, fileOptions );
      }
      catch( SFtpStatusResponseException e )
      {
        if( e.StatusResponse.Code == SFtpConstants.StatusResponse.OperationUnsupported )
          throw new UnsupportedFileLockException( share, this, e );
        else
          throw new FileSystem.ItemAccessDeniedException( "Cannot open item on SFtp server for reading. See inner exception for details.", this, e );
      }

      return sftpStream;
    }

    /// <summary>
    /// Same error mapping as DoOpenRead, with overwrite passed to the client as given.
    /// </summary>
    protected override Stream DoOpenWrite( FileSystemEventsSession session, bool overwrite, FileShare share, FileOptions fileOptions )
    {
      SFtpStream sftpStream = null;

      try
      {
        sftpStream = this.m_sftpSession.SFtpClient.OpenWriteStream( m_fullName, overwrite, share, true, fileOptions );
      }
      catch( SFtpStatusResponseException e )
      {
        if( e.StatusResponse.Code == SFtpConstants.StatusResponse.OperationUnsupported )
          throw new UnsupportedFileLockException( share, this, e );
        else
          throw new FileSystem.ItemAccessDeniedException( "Cannot open item on SFtp server for writing. See inner exception for details.", this, e );
      }
      return sftpStream;
    }

    protected override Stream DoCreateWrite( FileSystemEventsSession session, FileShare share, FileOptions fileOptions )
    {
      // Create-write is an open-write with overwrite forced to true.
      return DoOpenWrite( session, true, share, fileOptions );
    }

    #endregion

    #endregion

    #region IFile Members

    /// <summary>
    /// True only for an SFtpFile on the same session object whose full name matches ordinally and
    /// case-sensitively; the same path through another session on the same server doesn't match.
    /// </summary>
    public override bool IsSameAs( FileSystemItem target )
    {
      SFtpFile other = target as SFtpFile;
      if( other == null )
        return false;

      return other.m_sftpSession == m_sftpSession && other.FullName == m_fullName;
    }

    /// <summary>
    /// A path counts as rooted when it starts with the local directory separator.
    /// </summary>
    protected override bool IsPathRooted( string path )
    {
      return path.StartsWith( System.IO.Path.DirectorySeparatorChar.ToString() );
    }

    #endregion

    #region IBatchUpdateable Members

    public void BeginUpdate()
    {
      this.BeginUpdate( null, null );
    }

    /// <summary>
    /// Only counts nesting; events and userData aren't used.
    /// </summary>
    public void BeginUpdate( FileSystemEvents events, object userData )
    {
      ++m_references;
    }


    public void EndUpdate()
    {
      this.EndUpdate( null, null );
    }

    /// <summary>
    /// Writes only when this call takes the count from one to zero and some field is staged; an
    /// EndUpdate at zero writes nothing, so a change set outside any batch waits for a full
    /// BeginUpdate/EndUpdate pair. Only the marked fields are sent; after setting just the write
    /// time the mask is ModifyTime plus ModifyTime64Bits.
    /// </summary>
    public void EndUpdate( FileSystemEvents events, object userData )
    {
      bool mustApplyChanges = false;

      if( m_references > 0 )
      {
        if( --m_references == 0 )
        {
          mustApplyChanges = true;
          m_references = 0;
        }
      }

      // Write modification back
      if( mustApplyChanges && this.m_info.ForcedValidAttributeFlags != null )
      {
        try
        {
          this.m_sftpSession.SFtpClient.SetFileAttributes( this.m_fullName,
                                                           this.m_info,
                                                           (SFtpConstants.ValidAttributeFlags)this.m_info.ForcedValidAttributeFlags );
        }
        finally
        {
          // The staged flags are cleared even after a failure, which reaches the caller, so a
          // rejected change isn't retried at the next EndUpdate.
          this.m_info.ForcedValidAttributeFlags = null;
        }
      }
    }
    #endregion

    #region AbstractFile Members

    protected override int GetStreamBufferSize( FileSystemEventsSession session, Stream sourceStream, Stream destinationStream, FileSystemItem destinationFile )
    {
      // The size comes from the channel's maximum remote packet length minus SFTP write overhead,
      // clamped to 8 KiB through 256 KiB.
      return this.m_sftpSession.ComputeStreamBufferSize( destinationStream );
    }

    protected override bool IsPublicException( Exception exception )
    {
      // Only SSHException and its subclasses count as public exceptions.
      return SFtpSession.IsSSHException( exception );
    }

    protected override FileShare GetAutomaticReadFileShare()
    {
      return DefaultAutomaticReadFileShare;
    }

    protected override FileShare GetAutomaticWriteFileShare()
    {
      return DefaultAutomaticWriteFileShare;
    }
    #endregion
  }
}
