/*
 * Runs an SFTP session over an existing SSH connection. Connect opens an interactive session
 * channel on the SSHClient's connection protocol and starts the "sftp" subsystem on it. It then
 * hands the channel to the SFTP packet manager and to a new SFtp object, which negotiates the
 * protocol version. Each path-based call converts the caller's path to '/' form with ToSftpPath or
 * ToSftpDirectory, then delegates to SFtpInternal, and returned paths go back through
 * ToFileSystemPath. File data moves through handles whose access and Deny flags come from a
 * FileShare value; SFtpReadStream and SFtpWriteStream wrap those handles and receive this client.
 * The window and packet-size settings are read only by Connect, and Disconnect clears the session
 * so that Connected reports false.
 */
using System;
using System.IO;
using Path = Xceed.Utils.Paths.Path;

using Xceed.SSH.SFtp;
using Xceed.SSH.Protocols;
using System.Collections.Generic;
using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  public class SFtpClient
  {
    protected SSHClient SshClientInternal;
    protected Xceed.SSH.SFtp.SFtp SFtpInternal;
    protected SSHConnectionProtocolChannel ChannelInternal;
    protected long LocalWindowInitialSizeInternal;
    protected long LocalWindowAdjustmentThresholdInternal;
    protected long LocalWindowTargetSizeInternal;
    protected int MaximumReceivePacketSizeInternal;
    protected SSHPacketIOManager PacketIOManagerInternal;
    protected SSHConnectionProtocol ConnectionProtocolInternal;
    protected SFtpPacketIOManager SFTPPacketIOManagerInternal;
    protected string AbsoluteHomePathInternal;

    public event InitializingSFtpReadStreamEventHandler InitializingSFtpReadStream;

    /// <summary>
    /// 1,048,576 bytes (1 MiB). Connect uses it as the channel's maximum receive packet size unless
    /// OverrideChannelParameters changes it.
    /// </summary>
    public const int DefaultMaximumReceivePacketSize = 1048576;
    /// <summary>
    /// Lets other openers read, write and delete, so a handle opened with this default gets none of
    /// the Deny open flags.
    /// </summary>
    public const FileShare DefaultReadFileShare = FileShare.Read | FileShare.Write | FileShare.Delete;
    public const FileShare DefaultWriteFileShare = FileShare.Read | FileShare.Write | FileShare.Delete;

    public SFtpClient()
    {
      SFTPPacketIOManagerInternal = new SFtpPacketIOManager();

      // Equal to int.MaxValue, the largest value that the (int) cast in Connect keeps unchanged.
      LocalWindowInitialSizeInternal = 0x7fffffff;
      LocalWindowAdjustmentThresholdInternal = SSHConnectionProtocolChannel.DefaultWindowSizeAdjustThreshold;
      LocalWindowTargetSizeInternal = SSHConnectionProtocolChannel.DefaultTargetWindowSize;
      MaximumReceivePacketSizeInternal = DefaultMaximumReceivePacketSize;
    }

    public SSHClient SSHClient
    {
      get
      {
        return SshClientInternal;
      }
    }

    public SSHConnectionProtocolChannel Channel
    {
      get
      {
        return ChannelInternal;
      }
    }

    public Xceed.SSH.SFtp.SFtp SFtp
    {
      get
      {
        return SFtpInternal;
      }
    }

    public bool Connected
    {
      get
      {
        return SFtpInternal != null
          && SFtpInternal.Connected;
      }
    }

    /// <summary>
    /// Returns -1 while there is no SFtp session or the session has no ClientVersion yet.
    /// </summary>
    public int SFtpClientProtocolVersion
    {
      get
      {
        int version = -1;

        if( ( SFtpInternal != null ) && ( SFtpInternal.ClientVersion != null ) )
        {
          version = SFtpInternal.ClientVersion.Version;
        }

        return version;
      }
    }

    /// <summary>
    /// Returns -1 without a session. Otherwise it returns the server version that GetRealPath uses
    /// to pick between single-request and manual path resolution.
    /// </summary>
    public int SFtpServerProtocolVersion
    {
      get
      {
        int version = -1;

        if( SFtpInternal != null )
        {
          version = SFtpInternal.EffectiveServerVersion;
        }

        return version;
      }
    }

    /// <summary>
    /// Connect reads this and the following window and packet-size properties when it opens a
    /// channel, so a change affects the next Connect, not the current channel.
    /// </summary>
    public long LocalWindowAdjustmentThreshold
    {
      get
      {
        return LocalWindowAdjustmentThresholdInternal;
      }
      set
      {
        LocalWindowAdjustmentThresholdInternal = value;
      }
    }

    public long LocalWindowInitialSize
    {
      get
      {
        return LocalWindowInitialSizeInternal;
      }
      set
      {
        LocalWindowInitialSizeInternal = value;
      }
    }

    public long LocalWindowTargetSize
    {
      get
      {
        return LocalWindowTargetSizeInternal;
      }
      set
      {
        LocalWindowTargetSizeInternal = value;
      }
    }

    public int MaximumReceivePacketSize
    {
      get
      {
        return MaximumReceivePacketSizeInternal;
      }
      set
      {
        MaximumReceivePacketSizeInternal = value;
      }
    }

    /// <summary>
    /// Null or empty input returns an empty string. Otherwise every '/' becomes
    /// Path.DirectorySeparatorChar, with no other normalization.
    /// </summary>
    public static string ToFileSystemPath( string sftpPath )
    {
      if( string.IsNullOrEmpty( sftpPath ) )
        return string.Empty;

      return sftpPath.Replace( '/', Path.DirectorySeparatorChar );
    }

    /// <summary>
    /// Always appends one separator, so a null or empty input yields the separator alone.
    /// </summary>
    public static string ToFileSystemDirectory( string sftpPath )
    {
      string fileSystemPath = ToFileSystemPath( sftpPath );

      return ( fileSystemPath + Path.DirectorySeparatorChar );
    }

    public static string ToSftpPath( string fileSystemPath )
    {
      if( string.IsNullOrEmpty( fileSystemPath ) )
        return string.Empty;

      return fileSystemPath.Replace( Path.DirectorySeparatorChar, '/' );
    }

    /// <summary>
    /// Trailing slashes are stripped so that "dir/" and "dir" produce the same request. Example:
    /// "a//" becomes "a", while the root "/" is kept as is, and an empty input stays empty.
    /// </summary>
    public static string ToSftpDirectory( string fileSystemPath )
    {
      string sftpPath = ToSftpPath( fileSystemPath );

      if( !sftpPath.Equals( "/" ) )
      {
        sftpPath = sftpPath.TrimEnd( new char[] { '/' } );
      }

      return sftpPath;
    }

    public void Connect( SSHClient sshClient )
    {
      this.Connect( sshClient, 0 );
    }

    /// <summary>
    /// sftpVersion is clamped to 0..SFtpVersion6 before negotiation. If opening the channel or
    /// starting the subsystem fails, the channel is closed only while the SSH link is still
    /// connected, and the exception is rethrown. A failure after that point runs Disconnect before
    /// rethrowing.
    /// </summary>
    public void Connect( SSHClient sshClient, int sftpVersion )
    {
      SshClientInternal = sshClient;
      ConnectionProtocolInternal = sshClient.ConnectionProtocol;
      PacketIOManagerInternal = sshClient.ConnectionProtocol?.ConnectionManager.PacketIOManager;

      SSHConnectionProtocol connection = sshClient.ConnectionProtocol;

      if( connection == null )
      {
        // The client and packet manager fields are already set when this throws.
        throw new SSHException( "Cannot connect SFTP. SSHConnectionProtocol is null." );
      }

      // OverrideChannelParameters may change the window size and packet size based on the server's
      // identification string. The adjustment threshold and target size are passed through
      // unchanged.
      int overriddenLocalWindowInitialSize = ( int )LocalWindowInitialSizeInternal;
      int overriddenMaximumReceivePacketSize = MaximumReceivePacketSizeInternal;

      int overriddenLocalWindowAdjustmentThreshold = ( int )LocalWindowAdjustmentThresholdInternal;
      int overriddenLocalWindowTargetSize = ( int )LocalWindowTargetSizeInternal;


      SSHConnectionProtocol.OverrideChannelParameters( ref overriddenLocalWindowInitialSize, ref overriddenMaximumReceivePacketSize, sshClient.TransportLayerProtocol.ServerSSHIdentificationString, sshClient.ConnectionProtocol.ConnectionManager.TraceWriter );

      // Declared outside the try so the catch can close the channel if opening got that far.
      SSHConnectionProtocolChannel channel = null;
      try
      {
        channel = connection.OpenInteractiveSessionChannel( overriddenLocalWindowInitialSize, overriddenLocalWindowAdjustmentThreshold, overriddenLocalWindowTargetSize, overriddenMaximumReceivePacketSize );
        connection.StartSubsystem( channel, "sftp" );
      }
      catch( Exception )
      {
        if( sshClient.Connected )
          connection.CloseChannel( channel );

        throw;
      }

      // Both fields are set before SFtp.Connect because Disconnect, used in the catch below,
      // returns at once while SFtpInternal is null and needs ChannelInternal to close the channel.
      ChannelInternal = channel;
      SFtpInternal = new Xceed.SSH.SFtp.SFtp();
      try
      {
        SFTPPacketIOManagerInternal.DoConnect( channel, PacketIOManagerInternal, SFtpInternal );
        ISSHSequenceNumberGenerator sendSequenceGenerator = sshClient.ConnectionProtocol.ConnectionManager.SendSequenceNumberGenerator;

        // Example: -3 becomes 0, and 9 becomes SFtpVersion6. Values strictly between the two
        // bounds pass through unchanged.
        if( sftpVersion <= 0 )
          sftpVersion = 0;
        else if( sftpVersion >= Constants.SFtpVersion6 )
          sftpVersion = Constants.SFtpVersion6;

        SFtpInternal.Connect( sftpVersion, SFTPPacketIOManagerInternal, sendSequenceGenerator );
      }
      catch( Exception )
      {
        // Disconnect closes the channel even though SFtp never reported connected.
        this.Disconnect();
        throw;
      }
    }

    /// <summary>
    /// Returns immediately when there is no session, so a repeated call does nothing. Each step has
    /// its own try, so one failure does not skip the rest. The steps are: EOF, then closing the
    /// channel (only while the SSH client is connected), then SFtp disconnect, then packet manager
    /// disconnect. Caught exceptions are written to the trace and never rethrown.
    /// </summary>
    public void Disconnect()
    {
      if( SFtpInternal == null )
        return;

      // The trace writer comes from the packet manager field, which this method does not clear.
      ISSHTraceWriter traceWriter = PacketIOManagerInternal.ConnectionManager.TraceWriter;
      traceWriter.WriteLine( "SFtpClient.Disconnect(). Channel: {0}", ChannelInternal );

      SSHConnectionProtocol connection = SshClientInternal.ConnectionProtocol;
      //List to keep track of any exceptions thrown in SFtpClient.Disconnect()
      List<Exception> disconnectExceptions = null;
      if( !SshClientInternal.Connected )
      {
        // connection is closed already
        connection = null;
      }

      if( connection != null )
      {
        try
        {
          connection.SignalChannelEof( ChannelInternal );
        }
        catch( Exception e )
        {
          if( disconnectExceptions == null )
            disconnectExceptions = new List<Exception>();

          disconnectExceptions.Add( e );
        }

        try
        {
          connection.CloseChannel( ChannelInternal );
        }
        catch( Exception e )
        {
          if( disconnectExceptions == null )
            disconnectExceptions = new List<Exception>();

          disconnectExceptions.Add( e );
        }
      }

      try
      {
        SFtpInternal.Disconnect();
      }
      catch( Exception e )
      {
        if( disconnectExceptions == null )
          disconnectExceptions = new List<Exception>();

        disconnectExceptions.Add( e );
      }

      try
      {
        SFTPPacketIOManagerInternal.DoDisconnect();
      }
      catch( Exception e )
      {
        if( disconnectExceptions == null )
          disconnectExceptions = new List<Exception>();

        disconnectExceptions.Add( e );
      }

      // Cleared even when steps failed, so Connected reads false afterwards and Connect can be
      // called again.
      SFtpInternal = null;
      SshClientInternal = null;

      if( disconnectExceptions != null )
      {
        int logCount = 1;
        traceWriter.WriteLine( "SFtpClient.Disconnect(): threw one or more exceptions but it can be safely ignored. SFtpClient will still disconnect. Exception log is below." );

        //Log all exceptions caught
        foreach( Exception disconnectException in disconnectExceptions )
        {
          // Example: with two failures, the entries are numbered 1 and 2. Any inner exceptions of
          // the first failure are also logged under number 1.
          traceWriter.WriteLine( "{0}. {1}: {2}\n{3}", logCount, disconnectException.GetType().FullName, disconnectException.Message, disconnectException.StackTrace );
          //Log inner exceptions if any
          for( Exception innerException = disconnectException.InnerException; innerException != null; innerException = innerException.InnerException )
          {
            traceWriter.WriteLine( "{0}. Inner exception: {1}: {2}\n{3}", logCount, innerException.GetType().FullName, innerException.Message, innerException.StackTrace );
          }
          logCount++;
        }
      }
    }

    /// <summary>
    /// Throws InvalidOperationException unless Connected is true.
    /// </summary>
    public void ValidateConnection()
    {
      if( !Connected )
        throw new InvalidOperationException( "The operation cannot be performed because the SFtpClient is not connected to the server." );
    }

    /// <summary>
    /// Resolves path with composePaths applied in order and returns it in file-system form. Each
    /// composePaths entry is rewritten in the caller's array to its '/' form.
    /// </summary>
    public string GetRealPath( string path, out Attrs attributes, params string[] composePaths )
    {
      SFtpStatusResponseException sftpException = null;
      SSHPacketPayload responsePayload = null;
      Attrs homeAttributes = null;

      path = ToSftpPath( path );

      int composePathCount = composePaths.Length;
      for( int i = 0; i < composePathCount; i++ )
        composePaths[ i ] = ToSftpPath( composePaths[ i ] );

      int effectiveSFtpVersion = SFtpInternal.EffectiveServerVersion;

      bool canUseNormal = true;
      string realPath = null;
      // Version 6 servers compose and resolve in one request. NoSuchFile and NoSuchPath fall back
      // to the manual composition below, and any other status is thrown.
      if( effectiveSFtpVersion >= Constants.SFtpVersion6 )
      {
        realPath = SFtpInternal.GetRealPath( path,
                                             SFtpConstants.RealPathControl.ControlsResultsInTypeAndAttrs,
                                             out attributes,
                                             out sftpException,
                                             composePaths );
        if( realPath != null )
        {
          realPath = ToFileSystemPath( realPath );
          canUseNormal = false;
        }
        else if( ( sftpException != null )
                 && ( ( sftpException.StatusResponse.Code == SFtpConstants.StatusResponse.NoSuchFile )
                      || ( sftpException.StatusResponse.Code == SFtpConstants.StatusResponse.NoSuchPath ) ) )
        {
          canUseNormal = true;
        }
        else
          throw sftpException;
      }
      else
      {
        canUseNormal = true;
        // Older servers skip the single request; attributes are filled in after the manual lookup
        // below.
        attributes = null;
      }

      if( canUseNormal )
      {
        // An entry beginning with '/' replaces the path, and any other entry is appended after
        // exactly one '/'. Example: path "a/" with entries "b" then "/c" gives "a/b" and then
        // "/c". Empty entries are skipped.
        foreach( string thisPath in composePaths )
        {
          if( string.IsNullOrEmpty( thisPath ) )
            continue;

          if( thisPath[ 0 ] == '/' )
          {
            path = thisPath;
          }
          else
          {
            path = string.Format( "{0}/{1}", path.TrimEnd( new char[] { '/' } ), thisPath );
          }
        }

        // A relative or empty path is prefixed with the home directory. The home directory is
        // fetched once by resolving "" and is forced to end in '/'. Example: home "/home/u" plus
        // "docs" gives "/home/u/docs".
        if( ( path.Length == 0 ) || ( path[ 0 ] != '/' ) )
        {
          if( AbsoluteHomePathInternal == null )
          {
            AbsoluteHomePathInternal = SFtpInternal.GetRealPath( "", SFtpConstants.RealPathControl.ReturnsAbsPathNoControls, out homeAttributes );

            if( !AbsoluteHomePathInternal.EndsWith( "/", StringComparison.OrdinalIgnoreCase ) )
              AbsoluteHomePathInternal += "/";
          }

          path = AbsoluteHomePathInternal + path;
        }

        // The exception from this lookup is not checked. An empty answer leaves the composed path
        // as the result, so a nonexistent item still yields an absolute path.
        realPath = SFtpInternal.GetRealPath( path, SFtpConstants.RealPathControl.ControlsResultsInTypeAndAttrs, false, true, out responsePayload, out attributes, out sftpException );

        if( string.IsNullOrEmpty( realPath ) )
          realPath = path;

        realPath = ToFileSystemPath( realPath );

        // When the server returned no attributes, an empty Attrs tagged with the server version is
        // returned, so callers never receive null here.
        if( attributes == null )
        {
          attributes = new Attrs();
          attributes.Version = effectiveSFtpVersion;
        }
      }

      return realPath;
    }

    public Attrs GetFolderAttributes( string path, SFtpConstants.ValidAttributeFlags desiredAttributes )
    {
      path = ToSftpPath( path );

      return SFtpInternal.GetItemAttributes( path, desiredAttributes );
    }

    public Attrs GetFileAttributes( string path, SFtpConstants.ValidAttributeFlags desiredAttributes )
    {
      path = ToSftpPath( path );

      return SFtpInternal.GetItemAttributes( path, desiredAttributes );
    }

    public Attrs GetHandleAttributes( byte[] handle, SFtpConstants.ValidAttributeFlags desiredAttributes )
    {
      return SFtpInternal.GetItemAttributes( handle, desiredAttributes );
    }

    public void SetFileAttributes( string path, Attrs attributes, SFtpConstants.ValidAttributeFlags desiredAttributes )
    {
      this.SetItemAttributes( path, attributes, desiredAttributes );
    }

    /// <summary>
    /// ToSftpDirectory drops trailing slashes. The ToSftpPath call inside SetItemAttributes then
    /// leaves the path unchanged.
    /// </summary>
    public void SetFolderAttributes( string path, Attrs attributes, SFtpConstants.ValidAttributeFlags desiredAttributes )
    {
      path = ToSftpDirectory( path );

      this.SetItemAttributes( path, attributes, desiredAttributes );
    }

    public void SetItemAttributes( string path, Attrs attributes, SFtpConstants.ValidAttributeFlags desiredAttributes )
    {
      path = ToSftpPath( path );

      // The forced flags are swapped in only for this call, and restored even if the server call
      // throws.
      SFtpConstants.ValidAttributeFlags? prevForcedValidAttributeFlags = attributes.ForcedValidAttributeFlags;
      attributes.ForcedValidAttributeFlags = desiredAttributes;

      try
      {
        SFtpInternal.SetItemAttributes( path, attributes );
      }
      finally
      {
        attributes.ForcedValidAttributeFlags = prevForcedValidAttributeFlags;
      }
    }

    public bool FileExists( string path )
    {
      return FileExists( path, SFtpConstants.ItemType.File, out Attrs _ );
    }

    public bool FileExists( string path, SFtpConstants.ItemType desiredType, out Attrs attributes )
    {
      path = ToSftpPath( path );

      return SFtpInternal.ItemExists( path, desiredType, out attributes );
    }

    public bool FolderExists( string path )
    {
      return FolderExists( path, SFtpConstants.ItemType.Folder, out Attrs _ );
    }

    /// <summary>
    /// Trailing slashes are removed first, so "dir/" and "dir" are checked alike.
    /// </summary>
    public bool FolderExists( string path, SFtpConstants.ItemType desiredType, out Attrs attributes )
    {
      path = ToSftpDirectory( path );

      return SFtpInternal.ItemExists( path, desiredType, out attributes );
    }

    public void RenameItem( string oldPath, string newPath )
    {
      // The defaults let the rename replace an existing target and pass the Native flag.
      this.RenameItem( oldPath, newPath, SFtpConstants.RenameFlags.Overwrite | SFtpConstants.RenameFlags.Native );
    }

    public void RenameItem( string oldPath, string newPath, SFtpConstants.RenameFlags flags )
    {
      oldPath = ToSftpPath( oldPath );
      newPath = ToSftpPath( newPath );

      SFtpInternal.RenameItem( oldPath, newPath, flags );
    }

    public void CreateFile( string path, Attrs attributes )
    {
      path = ToSftpPath( path );

      SFtpInternal.CreateFile( path, attributes );
    }

    public void RemoveFile( string path )
    {
      path = ToSftpPath( path );

      SFtpInternal.RemoveFile( path );
    }

    public void CreateDirectory( string path, Attrs attributes )
    {
      path = ToSftpDirectory( path );

      SFtpInternal.CreateDirectory( path, attributes );
    }

    public void RemoveDirectory( string path )
    {
      path = ToSftpDirectory( path );

      SFtpInternal.RemoveDirectory( path );
    }

    /// <summary>
    /// Each filename in every response is converted in place to the local separator before the
    /// array is returned.
    /// </summary>
    public NameResponsePayload[] ReadDirectory( string path )
    {
      path = ToSftpDirectory( path );

      NameResponsePayload[] responses = SFtpInternal.ReadDirectory( path );

      foreach( NameResponsePayload response in responses )
      {
        foreach( FilenameAttributesPair pair in response.FilenameAttributesPairs )
        {
          pair.Filename = ToFileSystemPath( pair.Filename );
        }
      }

      return responses;
    }

    public long UploadFile( Stream localStream, string remotePath )
    {
      // The upload overloads default to FileShare.None, while OpenWriteStream's default,
      // DefaultWriteFileShare, allows read, write and delete sharing.
      return UploadFile( localStream, remotePath, true, FileShare.None );
    }

    public long UploadFile( Stream localStream, string remotePath, bool overwrite )
    {
      return UploadFile( localStream, remotePath, overwrite, FileShare.None );
    }

    public long UploadFile( Stream localStream, string remotePath, bool overwrite, int bufferSize )
    {
      byte[] buffer = new byte[ bufferSize ];

      return UploadFile( localStream, remotePath, overwrite, FileShare.None, buffer, 0, buffer.Length );
    }

    public long UploadFile( Stream localStream, string remotePath, bool overwrite, FileShare share )
    {
      // 28,672 bytes, the same buffer size that DownloadFile uses by default.
      int bufferSize = 28672;
      byte[] buffer = new byte[ bufferSize ];

      return UploadFile( localStream, remotePath, overwrite, share, buffer, 0, buffer.Length );
    }

    /// <summary>
    /// Copies until localStream.Read returns 0, reusing the same buffer offset for every chunk, and
    /// returns the number of bytes written. A zero count or a null localStream returns 0 without
    /// touching the remote file.
    /// </summary>
    public long UploadFile( Stream localStream, string remotePath, bool overwrite, FileShare share, byte[] buffer, int offset, int count )
    {
      long written = 0;

      if( offset < 0 )
        throw new ArgumentOutOfRangeException( "offset" );

      if( count < 0 )
        throw new ArgumentOutOfRangeException( "count" );

      if( ( offset + count ) > buffer.Length )
        throw new ArgumentException( "The sum of offset and count is greater than the buffer length." );

      if( ( count == 0 ) || ( localStream == null ) )
        return written;

      if( ( localStream != null ) && ( buffer == null ) )
        throw new ArgumentNullException( "buffer" );

      int read;

      // Opened only after argument checks, so rejected arguments never create or truncate the
      // remote file. Disposing it runs SFtpWriteStream.Close, which flushes pending write replies
      // with throwExceptions set to false.
      Stream remoteStream = OpenWriteStream( remotePath, overwrite, share );
      try
      {
        while( ( localStream != null ) && ( ( read = localStream.Read( buffer, offset, count ) ) > 0 ) )
        {
          remoteStream.Write( buffer, offset, read );
          written += read;
        }
      }
      finally
      {
        if( remoteStream != null )
          remoteStream.Dispose();
      }

      return written;
    }

    public long DownloadFile( string remotePath, Stream localStream )
    {
      int bufferSize = 28672;
      byte[] buffer = new byte[ bufferSize ];

      return DownloadFile( remotePath, localStream, buffer, 0, buffer.Length );
    }

    public long DownloadFile( string remotePath, Stream localStream, int bufferSize )
    {
      byte[] buffer = new byte[ bufferSize ];

      return DownloadFile( remotePath, localStream, buffer, 0, buffer.Length );
    }

    /// <summary>
    /// Reads until the remote stream returns 0 and returns the total number of bytes copied.
    /// </summary>
    public long DownloadFile( string remotePath, Stream localStream, byte[] buffer, int offset, int count )
    {
      if( buffer == null )
        throw new ArgumentNullException( "buffer" );

      if( offset < 0 )
        throw new ArgumentOutOfRangeException( "offset" );

      if( count < 0 )
        throw new ArgumentOutOfRangeException( "count" );

      if( ( offset + count ) > buffer.Length )
        throw new ArgumentException( "The sum of offset and count is greater than the buffer length." );

      long total = 0;
      if( count == 0 )
        return total;

      // Stream.Null discards the data, but the remote file is still read in full and counted.
      if( localStream == null )
        localStream = Stream.Null;

      int read;

      Stream remoteStream = OpenReadStream( remotePath );
      try
      {
        while( ( read = remoteStream.Read( buffer, offset, count ) ) > 0 )
        {
          localStream.Write( buffer, offset, read );
          total += read;
        }
      }
      finally
      {
        if( remoteStream != null )
          remoteStream.Dispose();
      }

      return total;
    }

    public byte[] OpenWriteHandle( string path, bool overwrite )
    {
      return OpenWriteHandle( path, overwrite, DefaultWriteFileShare );
    }

    /// <summary>
    /// With overwrite, the file is opened with CreateTruncate. Without it, the file is opened or
    /// created in append mode and AppendData access is added. Each FileShare bit that is absent
    /// adds its Deny flag; for example, FileShare.Read alone adds DenyWrite and DenyDelete.
    /// </summary>
    public byte[] OpenWriteHandle( string path, bool overwrite, FileShare share )
    {
      path = ToSftpPath( path );

      Attrs attributes = new Attrs();
      // Type File is the only attribute sent, which applies if the open creates the file.
      attributes.Type = SFtpConstants.ItemType.File;

      SFtpConstants.AccessFlags accessFlags = SFtpConstants.AccessFlags.WriteData | SFtpConstants.AccessFlags.WriteAttributes;
      SFtpConstants.OpenFileFlags openFlags = 0;

      if( overwrite )
      {
        openFlags |= SFtpConstants.OpenFileFlags.CreateTruncate;
      }
      else
      {
        openFlags |= SFtpConstants.OpenFileFlags.AppendData | SFtpConstants.OpenFileFlags.OpenOrCreate;
        accessFlags |= SFtpConstants.AccessFlags.AppendData;
      }

      if( ( share & FileShare.Read ) == 0 )
        openFlags |= SFtpConstants.OpenFileFlags.DenyRead;

      if( ( share & FileShare.Write ) == 0 )
        openFlags |= SFtpConstants.OpenFileFlags.DenyWrite;

      if( ( share & FileShare.Delete ) == 0 )
        openFlags |= SFtpConstants.OpenFileFlags.DenyDelete;

      return SFtpInternal.OpenFile( path, attributes, accessFlags, openFlags );
    }

    public SFtpStream OpenWriteStream( string path, bool overwrite )
    {
      return OpenWriteStream( path, overwrite, DefaultWriteFileShare );
    }

    public SFtpStream OpenWriteStream( string path, bool overwrite, FileShare share )
    {
      return OpenWriteStream( path, overwrite, share, true, FileOptions.None );
    }

    public SFtpStream OpenWriteStream( string path, bool overwrite, FileShare share, bool canSeek, FileOptions fileOptions )
    {
      byte[] handle = OpenWriteHandle( path, overwrite, share );

      // Passes ownHandle as true because the handle was opened here. The byte[] overload passes
      // false for a handle the caller supplied.
      return OpenWriteStream( handle, true );
    }

    public SFtpStream OpenWriteStream( byte[] handle )
    {
      return OpenWriteStream( handle, false );
    }

    public SFtpStream OpenWriteStream( byte[] handle, bool ownHandle )
    {
      return new SFtpWriteStream( this, handle, ownHandle );
    }

    public byte[] OpenReadHandle( string path )
    {
      return OpenReadHandle( path, DefaultReadFileShare );
    }

    public byte[] OpenReadHandle( string path, FileShare share )
    {
      path = ToSftpPath( path );

      Attrs attributes = new Attrs();

      SFtpConstants.AccessFlags accessFlags = SFtpConstants.AccessFlags.ReadData | SFtpConstants.AccessFlags.ReadAttributes;
      // OpenExisting means a read never creates the file. The Deny flags follow the same FileShare
      // mapping as OpenWriteHandle.
      SFtpConstants.OpenFileFlags openFlags = SFtpConstants.OpenFileFlags.OpenExisting;

      if( ( share & FileShare.Read ) == 0 )
        openFlags |= SFtpConstants.OpenFileFlags.DenyRead;

      if( ( share & FileShare.Write ) == 0 )
        openFlags |= SFtpConstants.OpenFileFlags.DenyWrite;

      if( ( share & FileShare.Delete ) == 0 )
        openFlags |= SFtpConstants.OpenFileFlags.DenyDelete;

      return SFtpInternal.OpenFile( path, attributes, accessFlags, openFlags );
    }

    public SFtpStream OpenReadStream( string path )
    {
      return OpenReadStream( path, DefaultReadFileShare );
    }

    public SFtpStream OpenReadStream( string path, FileShare share )
    {
      byte[] handle = OpenReadHandle( path, share );

      // Defaults to seekable with FileOptions.None and owns the handle it opened.
      return OpenReadStream( handle, true, true, FileOptions.None );
    }

    public SFtpStream OpenReadStream( string path, FileShare share, bool canSeek, FileOptions fileOptions )
    {
      byte[] handle = OpenReadHandle( path, share );

      return OpenReadStream( handle, true, canSeek, fileOptions );
    }

    public SFtpStream OpenReadStream( byte[] handle )
    {
      return OpenReadStream( handle, false, true, FileOptions.None );
    }

    public SFtpStream OpenReadStream( byte[] handle, bool ownHandle, bool canSeek, FileOptions fileOptions )
    {
      // InitializingSFtpReadStream is raised with the new stream and its options before the stream
      // is returned to the caller.
      SFtpReadStream stream = new SFtpReadStream( this, handle, ownHandle, canSeek, fileOptions );
      
      OnInitializingSFtpReadStream( new InitializingSFtpReadStreamEventArgs( stream, fileOptions ) );

      return stream;
    }

    public void WriteFile( byte[] handle, long offset, byte[] buffer, int bufferOffset, int count )
    {
      SFtpInternal.WriteFile( handle, offset, buffer, bufferOffset, count );
    }

    public int ReadFile( byte[] handle, long offset, byte[] buffer, int bufferOffset, int count )
    {
      return SFtpInternal.ReadFile( handle, offset, buffer, bufferOffset, count );
    }

    public void CloseHandle( byte[] handle )
    {
      // A null handle is ignored rather than sent to the server.
      if( handle != null )
        SFtpInternal.CloseHandle( handle );
    }

    /// <summary>
    /// The filter accepts only SFtp payloads whose RequestID matches, so a reply is matched to its
    /// own request. The result is cast to PayloadType.
    /// </summary>
    protected PayloadType ReceiveRequestPayload<PayloadType>( int requestID )
      where PayloadType : SSHPacketPayload
    {
      return ( PayloadType )PacketIOManagerInternal.ReceivePayload( payload => ( payload is SFtpPayload sftpPayload ) && sftpPayload.RequestID == requestID, typeof( PayloadType ) );
    }

    public SSHPacketPayload ReceiveRequestPayload( int requestID, params Type[] payloadTypes )
    {
      return PacketIOManagerInternal.ReceivePayload( payload => ( payload is SFtpPayload sftpPayload ) && sftpPayload.RequestID == requestID, payloadTypes );
    }

    protected virtual void OnInitializingSFtpReadStream( InitializingSFtpReadStreamEventArgs e )
    {
      // Copied to a local so that the null check and the call use the same delegate even if a
      // handler is removed in between.
      var eventHandler = InitializingSFtpReadStream;
      if( eventHandler != null )
      {
        eventHandler( this, e );
      }
    }
  }
}
