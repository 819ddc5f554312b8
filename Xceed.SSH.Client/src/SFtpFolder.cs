/*
 * Wraps a directory on an SFTP server as a file-system folder, turning folder operations into
 * SFtpClient calls through the shared SFtpSession. All attributes live in one cached Attrs record
 * in m_info: getters fill missing values from the server when first read, while setters only
 * change the cached record and mark which attribute groups are pending. Pending groups go to the
 * server when the outermost EndUpdate closes a BeginUpdate/EndUpdate nesting. Refreshes are
 * skipped while any update is open, so staged values survive until then.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

using Xceed.SSH.Core;
using Xceed.SSH.SFtp;
using Xceed.FileSystem;


namespace Xceed.SSH.Client
{
  /// <summary>
  /// The folder is its own batch updater: BatchUpdateable returns this, and the nesting count in
  /// m_references gates both refreshes and the sending of attributes.
  /// </summary>
  public class SFtpFolder : AbstractFolder, IBatchUpdateable
  {
    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.SFtpFolder class with
    //     a specified Xceed.SSH.Client.SFtpSession and the sftp root folder path.
    //
    // Parameters:
    //   session:
    //     The Xceed.SSH.Client.SFtpSession that represents the underlying sftp connection.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'session' is null.
    //
    public SFtpFolder( SFtpSession session )
      : this( session, "" )
    {
    }

    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.SFtpFolder class with
    //     a specified Xceed.SSH.Client.SFtpSession and full folder path.
    //
    // Parameters:
    //   session:
    //     The Xceed.SSH.Client.SFtpSession that represents the underlying sftp connection.
    //
    //   fullName:
    //     The full path of the sftp folder to wrap.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'session' is null, or if 'fullName' is null.
    public SFtpFolder( SFtpSession session, string fullName )
    {
      if( session == null )
        throw new ArgumentNullException( "session" );
      if( fullName == null )
        throw new ArgumentNullException( "fullName" );

      m_sftpSession = session;

      Attrs attrs;
      // The requested path is resolved on the server first, and the attributes returned with it
      // decide whether this path may be wrapped as a folder.
      string realPath = session.SFtpClient.GetRealPath( fullName, out attrs );

      // Besides Directory, Unknown and None are also accepted; any other reported type, such as
      // RegularFile, throws instead of wrapping a non-folder.
      if( ( attrs.Type != SFtpConstants.ItemType.Unknown )
        && ( attrs.Type != SFtpConstants.ItemType.Directory )
        && ( attrs.Type != SFtpConstants.ItemType.None )
        )
        throw new FileSystemException( String.Format( "SFtpFolder: Can't represent '{0}' as a folder because it already exists as a '{1}'.", fullName, attrs.Type ) );

      // Forces the type so the cached record describes a folder even when the server reported
      // Unknown or None.
      attrs.Type = SFtpConstants.ItemType.Directory;

      // The resolved path is split into parent and name through the out parameters, so
      // m_parentFolder and m_name stay consistent with m_fullName.
      m_fullName = SFtpSession.ComputeFullName( realPath, out m_parentFolder, out m_name, true );

      DoRefresh( attrs );
    }

    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.SFtpFolder class with
    //     a specified Xceed.SSH.Client.SFtpSession, parent folder, name of the folder,
    //     and file information.
    //
    // Parameters:
    //   session:
    //     The Xceed.SSH.Client.SFtpSession that represents the underlying sftp connection.
    //
    //   parentFolder:
    //     The parent folder's path.
    //
    //   name:
    //     The name of the folder.
    //
    //   info:
    //     The information associated to the folder.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'session', 'parentFolder' or 'name' are null.
    //
    //   System.ArgumentException::
    //     Thrown if 'name' is empty.
    internal SFtpFolder( SFtpSession session, string parentFolder, string name, Attrs info )
    {
      if( session == null )
        throw new ArgumentNullException( "session" );
      if( parentFolder == null )
        throw new ArgumentNullException( "parentFolder" );
      if( name == null )
        throw new ArgumentNullException( "item" );
      if( name.Length == 0 )
        throw new ArgumentException( "The folder name cannot be empty.", "name" );

      m_sftpSession = session;

      m_name = name;
      m_parentFolder = parentFolder;
      // The parent is passed by ref, so the helper may rewrite the stored parent path as well as
      // return the full name built from it.
      m_fullName = SFtpSession.ComputeFullName( ref m_parentFolder, name, true );

      // Takes the attributes from the directory listing as they are, with no server query; a null
      // record becomes an empty directory record.
      DoRefresh( info );
    }

    // Summary:
    //     Gets the full path of the folder represented by this instance.
    public override string HostedFullName
    {
      get
      {
        return m_sftpSession.ComputeHostedFullName( this );
      }
    }

    // Summary:
    //     Gets the Xceed.SSH.Client.SFtpSession that represents the underlying sftp
    //     connection
    public SFtpSession Session
    {
      get
      {
        return m_sftpSession;
      }
    }

    protected override FileAttributes DoAttributes
    {
      get
      {
        // Fetched on demand: only when no attribute bits are cached yet does a full attribute
        // query go to the server.
        if( ! m_info.FileAttributes.HasValue )
        {
          Attrs info = m_sftpSession.SFtpClient.GetFileAttributes( m_fullName,
            SFtpConstants.ValidAttributeFlags.Size | SFtpConstants.ValidAttributeFlags.Permissions
            | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.CreateTime
            | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes );

          if( info != null )
          {
            // The fresh server values are combined with the cached record through
            // KeepStagedAttributes rather than replacing it outright.
            m_info = SFtpSession.KeepStagedAttributes( info, m_info );
          }
          else
          {
            // When the server returns nothing, Normal is reported and nothing is cached, so the
            // next read queries the server again.
            return FileAttributes.Normal;
          }
        }

        return SFtpSession.ToFileSystemFileAttributes( m_info );
      }

      set
      {
        SFtpConstants.FileAttributeBits attr = SFtpSession.ToSFtpFileAttributes( value );

        // Only a new or changed value marks the FileAttributes group as pending, so setting the
        // same bits twice adds no work for EndUpdate.
        if( ( m_info.FileAttributes == null )
          || ( m_info.FileAttributes != attr ) )
        {
          m_info.FileAttributes = attr;
          // Keeps any existing valid-bits mask and falls back to the session default only when
          // none is set yet.
          m_info.ValidFileAttributes = m_info.ValidFileAttributes ?? SFtpSession.DefaultValidFileAttributes;
          m_info.ForcedValidAttributeFlags = m_info.ForcedValidAttributeFlags.GetValueOrDefault() | SFtpConstants.ValidAttributeFlags.FileAttributes;
        }
      }
    }

    protected override bool DoHasCreationDateTime
    {
      get
      {
        // Creation times are offered only when the server speaks SFTP version 6 or later and the
        // base class also allows them.
        return ( m_sftpSession.SFtpClient.SFtpServerProtocolVersion >= Constants.SFtpVersion6 ) && base.DoHasCreationDateTime;
      }
    }

    protected override DateTime DoCreationDateTime
    {
      get
      {
        if( ! m_info.CreateDateTime.HasValue )
        {
          Attrs info = m_sftpSession.SFtpClient.GetFileAttributes( m_fullName,
            SFtpConstants.ValidAttributeFlags.Size | SFtpConstants.ValidAttributeFlags.Permissions
            | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.CreateTime
            | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes );

          if( info != null )
          {
            m_info = SFtpSession.KeepStagedAttributes( info, m_info );
            // A server that omits the creation time gets DateTime.MinValue cached, so later reads
            // return it without another round trip.
            if( ! m_info.CreateDateTime.HasValue )
            {
              m_info.CreateDateTime = DateTime.MinValue;
            }
          }
          else
          {
            return DateTime.MinValue;
          }
        }

        return m_info.CreateDateTime.Value;
      }

      set
      {
        // Only the cache changes here; the CreateTime and SubsecondTimes flags make EndUpdate send
        // the value later.
        m_info.CreateDateTime = value;
        m_info.ForcedValidAttributeFlags = m_info.ForcedValidAttributeFlags.GetValueOrDefault() | SFtpConstants.ValidAttributeFlags.CreateTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes;
      }
    }

    protected override DateTime DoLastAccessDateTime
    {
      get
      {
        if( !m_info.AccessDateTime.HasValue )
        {
          Attrs info = m_sftpSession.SFtpClient.GetFileAttributes( m_fullName,
            SFtpConstants.ValidAttributeFlags.Size | SFtpConstants.ValidAttributeFlags.Permissions
            | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.CreateTime
            | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes );

          if( info != null )
          {
            m_info = SFtpSession.KeepStagedAttributes( info, m_info );
            // Same caching as the creation time: a missing access time is stored as
            // DateTime.MinValue to avoid repeated queries.
            if( !m_info.AccessDateTime.HasValue )
            {
              m_info.AccessDateTime = DateTime.MinValue;
            }
          }
          else
          {
            return DateTime.MinValue;
          }
        }

        return m_info.AccessDateTime.Value;
      }

      set
      {
        m_info.AccessDateTime = value;
        m_info.ForcedValidAttributeFlags = m_info.ForcedValidAttributeFlags.GetValueOrDefault() | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes;
      }
    }

    protected override DateTime DoLastWriteDateTime
    {
      get
      {
        if( !m_info.ModifyDateTime.HasValue )
        {
          Attrs info = m_sftpSession.SFtpClient.GetFileAttributes( m_fullName,
            SFtpConstants.ValidAttributeFlags.Size | SFtpConstants.ValidAttributeFlags.Permissions
            | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.CreateTime
            | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes );

          if( info != null )
          {
            m_info = SFtpSession.KeepStagedAttributes( info, m_info );
            // Same caching as the creation time: a missing modify time is stored as
            // DateTime.MinValue to avoid repeated queries.
            if( !m_info.ModifyDateTime.HasValue )
            {
              m_info.ModifyDateTime = DateTime.MinValue;
            }
          }
          else
          {
            return DateTime.MinValue;
          }
        }

        return m_info.ModifyDateTime.Value;
      }

      set
      {
        m_info.ModifyDateTime = value;
        m_info.ForcedValidAttributeFlags = m_info.ForcedValidAttributeFlags.GetValueOrDefault() | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes;
      }
    }

    protected override bool DoExists
    {
      get
      {
        try
        {
          // Always asks the server; the cached attributes are not consulted.
          return m_sftpSession.SFtpClient.FolderExists( m_fullName );
        }
        catch( SSHException sshException )
        {
          throw new FileSystemIOException( this, sshException );
        }
        catch
        {
          // SSH failures surface as FileSystemIOException, while any other exception is read as
          // the folder not existing.
          return false;
        }
      }
    }

    protected override string DoFullName
    {
      get
      {
        return m_fullName;
      }
    }

    protected override string DoName
    {
      get
      {
        return m_name;
      }
      set
      {
        try
        {
          SFtpClient client = m_sftpSession.SFtpClient;

          // Built from the parent with its trailing separators trimmed, e.g. parent "/home/" and
          // value "docs" give "/home/docs" when the separator is '/'.
          string newPath = m_parentFolder.TrimEnd( Path.DirectorySeparatorChar ) + Path.DirectorySeparatorChar + value;

          // The rename goes to the server only when the folder exists there; otherwise just the
          // local name and path change, ready for a later create.
          if( client.FolderExists( m_fullName ) )
          {
            m_sftpSession.SFtpClient.RenameItem( m_fullName, newPath );
          }

          m_name = value;
          // The stored full name ends with a separator again, which DoGetFile and DoGetFolder rely
          // on when they append a child name.
          m_fullName = newPath + Path.DirectorySeparatorChar;
        }
        catch( SSHException sshEx )
        {
          throw new FileSystemIOException( "An error occurred while renaming a folder.", this, sshEx );
        }
      }
    }

    protected override AbstractFolder DoParentFolder
    {
      get
      {
        // An empty name marks the root, which has no parent.
        if( m_name.Length == 0 )
          return null;

        // Each call builds a new instance, and so costs one more path resolution on the server.
        return new SFtpFolder( m_sftpSession, m_parentFolder );
      }
    }

    protected override AbstractFolder DoRootFolder
    {
      get
      {
        if( m_name.Length == 0 )
          return this;

        return new SFtpFolder( m_sftpSession, Path.DirectorySeparatorChar.ToString() );
      }
    }

    protected override bool DoIsRoot
    {
      get
      {
        return ( m_name.Length == 0 );
      }
    }

    protected override IBatchUpdateable BatchUpdateable
    {
      get
      {
        return this;
      }
    }

    protected override void DoRefresh( FileSystemEventsSession session )
    {
      // While a batch update is open, refreshing would replace m_info and drop the staged values
      // and pending flags, so it is skipped.
      if( m_references > 0 )
        return;

      Attrs attrs = m_sftpSession.SFtpClient.GetFolderAttributes( m_fullName,
        SFtpConstants.ValidAttributeFlags.Size | SFtpConstants.ValidAttributeFlags.Permissions
        | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.CreateTime
        | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes );

      DoRefresh( attrs );
    }

    protected void DoRefresh( Attrs info )
    {
      if( info != null )
      {
        m_info = info;
        // Server values replace the cache, and with them any pending attribute flags.
        m_info.ForcedValidAttributeFlags = null;
      }
      else
      {
        // With no attributes, the cache is emptied but kept typed as a directory.
        if( m_info == null )
        {
          m_info = new Attrs();
        }
        else
        {
          m_info.Clear();
        }

        m_info.Type = SFtpConstants.ItemType.Directory;
      }
    }

    protected override void DoCreate( FileSystemEventsSession session )
    {
      try
      {
        // The cached record goes along with the create request, so values set before creation
        // travel with it.
        m_sftpSession.SFtpClient.CreateDirectory( m_fullName, m_info );
      }
      catch( SSHException sshException )
      {
        throw new FileSystemIOException( "An error occurred while creating a folder.", this, sshException );
      }
    }

    protected override void DoDelete( FileSystemEventsSession session )
    {
      try
      {
        m_sftpSession.SFtpClient.RemoveDirectory( m_fullName );

        // After a successful removal the cached attributes no longer describe anything, so they
        // are cleared.
        m_info.Clear();
      }
      catch( SSHException sshException )
      {
        throw new FileSystemIOException( "An error occurred while deleting a folder.", this, sshException );
      }
    }

    protected override FileSystemItem[] DoGetChildItems( FileSystemEventsSession session )
    {
      List<FileSystemItem> children = new List<FileSystemItem>();

      try
      {
        NameResponsePayload[] folderContents = m_sftpSession.SFtpClient.ReadDirectory( m_fullName );

        // The listing may come back as several payloads, and entries from all of them are
        // collected into one array.
        foreach( NameResponsePayload payload in folderContents )
        {
          foreach( FilenameAttributesPair pair in payload.FilenameAttributesPairs )
          {
            // Only regular files and directories become children; entries of any other type are
            // left out.
            if( pair.Attributes.Type == SFtpConstants.ItemType.RegularFile )
            {
              SFtpFile file = new SFtpFile( m_sftpSession, m_fullName, pair.Filename, pair.Attributes );
              children.Add( file );
            }
            else if( ( pair.Attributes.Type == SFtpConstants.ItemType.Directory )
              && ( StringComparer.OrdinalIgnoreCase.Compare( pair.Filename, ".." ) != 0 )
              && ( StringComparer.OrdinalIgnoreCase.Compare( pair.Filename, @"." ) != 0 ) )
            {
              SFtpFolder folder = new SFtpFolder( m_sftpSession, m_fullName, pair.Filename, pair.Attributes );
              children.Add( folder );
            }
          }
        }

        return children.ToArray();
      }
      catch( SSHException sshException )
      {
        throw new FileSystemIOException( "An error occurred while creating a folder.", this, sshException );
      }
    }

    protected override AbstractFile DoGetFile( FileSystemEventsSession session, string fileName )
    {
      // Plain concatenation, so the child path is correct only while m_fullName ends with a
      // separator.
      return new SFtpFile( m_sftpSession, m_fullName + fileName );
    }

    protected override AbstractFolder DoGetFolder( FileSystemEventsSession session, string folderName )
    {
      return new SFtpFolder( m_sftpSession, m_fullName + folderName );
    }

    public override bool IsSameAs( FileSystemItem target )
    {
      SFtpFolder other = target as SFtpFolder;

      if( other == null )
        return false;

      // Equal only for the same session instance and an exact, case-sensitive match of the full
      // name.
      return ( ( other.m_sftpSession == m_sftpSession )
        && ( other.FullName == m_fullName ) );
    }

    protected override bool IsPathRooted( string path )
    {
      // A path counts as rooted only when it starts with the platform's directory separator.
      return path.StartsWith( Path.DirectorySeparatorChar.ToString() );
    }


    public void BeginUpdate()
    {
      this.BeginUpdate( null, null );
    }

    public void BeginUpdate( FileSystemEvents events, object userData )
    {
      // Calls may nest; each one must be matched by an EndUpdate before refreshes resume and
      // attributes are sent.
      m_references++;
    }

    public void EndUpdate()
    {
      this.EndUpdate( null, null );
    }

    public void EndUpdate( FileSystemEvents events, object userData )
    {
      bool applyAttributes = false;
      // An EndUpdate without a matching BeginUpdate leaves the count at zero and does nothing;
      // only the call that brings it from 1 to 0 applies the attributes.
      if( m_references > 0 )
      {
        if( ( --m_references ) == 0 )
        {
          applyAttributes = true;
          m_references = 0;
        }
      }

      // Nothing is sent when no setter marked a group, e.g. a BeginUpdate/EndUpdate pair with no
      // changes between them.
      if( applyAttributes && ( m_info.ForcedValidAttributeFlags != null ) )
      {
        try
        {
          // Sends only the attribute groups that the setters marked. A status error from the
          // server reaches the caller, and the pending flags are still cleared.
          m_sftpSession.SFtpClient.SetFolderAttributes( m_fullName, m_info, m_info.ForcedValidAttributeFlags.Value );
        }
        finally
        {
          m_info.ForcedValidAttributeFlags = null;
        }
      }
    }

    /// <summary>
    /// AN SFTP Folder:
    /// If stay in the domain of SSHExceptions...
    /// </summary>
    protected override bool IsPublicException( Exception exception )
    {
      return SFtpSession.IsSSHException( exception );
    }

    private SFtpSession m_sftpSession;
    private string m_parentFolder;
    private string m_fullName;
    private string m_name;
    private Attrs m_info;
    /// <summary>
    /// Depth of open BeginUpdate calls; it is nonzero while changes are being staged.
    /// </summary>
    private long m_references;
  }
}
