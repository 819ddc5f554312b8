using System;
using System.IO;
using System.Text;

using Xceed.FileSystem;
using Xceed.SSH.Core;
using Xceed.SSH.Protocols;
using Xceed.SSH.SFtp;
using Xceed.Utils.Paths;
using Xceed.Utils.Streams;

namespace Xceed.SSH.Client
{
  /// <summary>
  /// The SFtpSession provides an easy to use interface to read, write and manipulate files and folders over 
  /// an encrypted and secure SSH connection with a server that supports the SFtp protocol.
  /// </summary>
  /// <remarks>
  /// To use a SFtpSession:
  /// <list type="number">
  /// <item>
  /// <description>Create the session by calling one of the constructors. The SSHClient instance passed to the
  /// constructor must be connected and authenticated. If you create the SFtpSession with the connect parameter
  /// set to true, the constructor will automatically connect to the server.</description>
  /// </item>
  /// <item>
  /// <description>
  /// If the connect parameter was not set to true, or if you call the <see cref="Disconnect">Disconnect</see>
  /// method to disconnect from the server and you wish to SFtpSession to reconnect, call the <see cref="Connect">Connect</see> method. Don't forget to set <see cref="Timeout">Timeout</see> if you need a value other than the default one.
  /// </description>
  /// </item>
  /// <item>
  /// <description>
  /// If you need to be notified of the session state, you can register to the <see cref="TraceWriter">TraceWriter</see> and capture any exceptions that might happen while simply closing the session.
  /// You can use the <see cref="DebugTracer">DebugTracer</see> for testing purposes or any other class that derives from <see cref="System.IO.TextWriter" />.
  /// </description>
  /// </item>
  /// <item>
  /// <description>
  /// To delete the session, you can simply let it go out of scope. The instance will be disposed by the
  /// Garbage Collector. If you wish to dispose of the session deterministically, you can use the 
  /// <see cref="Dispose">Dispose</see> method and, if you wish to disconnect from the SSH server, you can call the <see cref="Disconnect">Disconnect</see> method.
  /// </description>
  /// </item>
  /// </list>
  /// </remarks>
  /// <seealso cref="SFtpFile">SFtpFile</seealso>
  /// <seealso cref="Xceed.SSH.Client.SSHClient">SSHClient</seealso>
  /// <seealso cref="Xceed.SSH.Client.SFtpClient">SFtpClient</seealso>
  public class SFtpSession:
    IDisposable
  {
    #region Constants

    /// <summary>
    /// The default SFtp attributes used to request a remote file's attributes.
    /// </summary>
    public const SFtpConstants.ValidAttributeFlags DefaultSFtpAttributes
      = SFtpConstants.ValidAttributeFlags.AccessTime
      | SFtpConstants.ValidAttributeFlags.AccessTime64Bits
      | SFtpConstants.ValidAttributeFlags.CreateTime
      | SFtpConstants.ValidAttributeFlags.CreateTime64Bits
      | SFtpConstants.ValidAttributeFlags.Permissions
      | SFtpConstants.ValidAttributeFlags.ModifyTime
      | SFtpConstants.ValidAttributeFlags.ModifyTime64Bits
      | SFtpConstants.ValidAttributeFlags.Size;

    /// <summary>
    /// The attribute bits taken as valid when the server gave no valid mask.
    /// </summary>
    public const Xceed.SSH.SFtp.SFtpConstants.FileAttributeBits DefaultValidFileAttributes
      = Xceed.SSH.SFtp.SFtpConstants.FileAttributeBits.ReadOnly
      | Xceed.SSH.SFtp.SFtpConstants.FileAttributeBits.Archive
      | Xceed.SSH.SFtp.SFtpConstants.FileAttributeBits.Compressed
      | Xceed.SSH.SFtp.SFtpConstants.FileAttributeBits.Hidden
      | Xceed.SSH.SFtp.SFtpConstants.FileAttributeBits.System
      | Xceed.SSH.SFtp.SFtpConstants.FileAttributeBits.Encrypted
      | Xceed.SSH.SFtp.SFtpConstants.FileAttributeBits.SparseFile;

    /// <summary>
    /// The minimum length of a stream's buffer, in bytes.
    /// </summary>
    public const int MinimumStreamBufferSize = 8 * 1024;

    /// <summary>
    /// The maximum length of a stream's buffer, in bytes.
    /// </summary>
    public const int MaximumStreamBufferSize = 256 * 1024;

    /// <summary>
    /// The "schema" part of a hosted full name.
    /// </summary>
    public const string HostedFullNamePrefix = "sftp://";
    #endregion

    #region Private fields

    protected System.IO.TextWriter TraceWriterInternal;

    protected SSHClient SshClientInternal;
    protected SFtpClient SftpClientInternal;

    bool m_disposed = false;
    object m_connectionsLock = new object();
    int m_timeout = 30;
    #endregion

    #region Constructors

    /// <summary>
    /// Constructs an instance of the SFtpSession class with a default SFtpClient instance and the supplied SSHClient instance.
    /// This constructor will also connect the session to the Sftp server. The SSHClient object must be connected and authenticated.
    /// By default, the connection is done using a suitable version of the Sftp protocol.
    /// </summary>
    /// <param name="sshClient">The SSHClient instance that specifies the SSH connection to use.</param>
    /// <remark>
    /// This constructor needs, as a first parameter, an instance of a connected and authenticated implementation of SSHClient.
    /// </remark>
    public SFtpSession( SSHClient sshClient )
      : this( null, sshClient, 0, true )
    {
    }

    /// <summary>
    /// Constructs an instance of the SFtpSession class with a default SFtpClient instance and the supplied SSHClient instance.
    /// This constructor will also connect the session to the Sftp server. The SSHClient object must be connected and authenticated.
    /// </summary>
    /// <param name="sshClient">The SSHClient instance that specifies the SSH connection to use.</param>
    /// <param name="sftpVersion">The minimum SFtp protocol version to use. If 0, the default version is used.</param>
    /// <remark>This constructor uses the SSHClient, SFtpClient object and the Sftp protocol version that are passed as parameters.</remark>
    public SFtpSession( SSHClient sshClient, int sftpVersion )
      : this( null, sshClient, sftpVersion, true )
    {
    }

    /// <summary>
    /// Constructs an instance of the SFtpSession class with a default SFtpClient instance and the supplied SSHClient instance.
    /// This constructor will optionally connect the session to the Sftp server. The SSHClient object must be be connected and authenticated.
    /// By default, the connection is done using a suitable version of the Sftp protocol.
    /// </summary>
    /// <param name="sshClient">The SSHClient instance that specifies the SSH connection to use.</param>
    /// <param name="connect">Determines whether or not the SftpClient object should be connected to the SFTP server.</param>
    /// <remark>This constructor uses the SSHClient object that is passed as a parameter. If you set the <paramref name="connect">connect</paramref> to false, you must explicitly call <see cref="Connect">Connect</see>.</remark>
    public SFtpSession( SSHClient sshClient, bool connect )
      : this( null, sshClient, 0, connect )
    {
    }

    /// <summary>
    /// Constructs an instance of the SFtpSession class with a default SFtpClient instance and the supplied SSHClient instance.
    /// This constructor will optionally connect the session to the Sftp server. The SSHClient object must be be connected and authenticated.
    /// </summary>
    /// <param name="sshClient">The SSHClient instance that specifies the SSH connection to use.</param>
    /// <param name="sftpVersion">The minimum SFtp protocol version to use. If 0, the default version is used.</param>
    /// <param name="connect">Determines whether or not the SftpClient object should be connected to the SFTP server.</param>
    /// <remark>This constructor uses the SSHClient object that is passed as a parameter. If you set the <paramref name="connect">connect</paramref> to false, you must explicitly call <see cref="Connect">Connect</see>.</remark>
    public SFtpSession( SSHClient sshClient, int sftpVersion, bool connect )
      : this( null, sshClient, sftpVersion, connect )
    {
    }

    /// <summary>
    /// Constructs an instance of the SFtpSession class with the supplied SFtpClient and SSHClient instances.
    /// This constructor will also connect the session to the Sftp server. The SSHClient object must be connected and authenticated.
    /// By default, the connection is done using a suitable version of the Sftp protocol.
    /// </summary>
    /// <param name="sftpClient">The SFtpClient instance that specifies the Sftp client to use. Can be null.</param>
    /// <param name="sshClient">The SSHClient instance that specifies the SSH connection to use.</param>
    /// <remark>This constructor uses the SSHClient and SFtpClient objects that are passed as parameters.</remark>
    public SFtpSession( SFtpClient sftpClient, SSHClient sshClient )
      : this( sftpClient, sshClient, 0, true )
    {
    }

    /// <summary>
    /// Constructs an instance of the SFtpSession class with the supplied SFtpClient and SSHClient instances.
    /// This constructor will also connect the session to the Sftp server. The SSHClient object must be connected and authenticated.
    /// </summary>
    /// <param name="sftpClient">The SFtpClient instance that specifies the Sftp client to use. Can be null.</param>
    /// <param name="sshClient">The SSHClient instance that specifies the SSH connection to use.</param>
    /// <param name="sftpVersion">The minimum SFtp protocol version to use. If 0, the default version is used.</param>
    /// <remark>This constructor uses the SSHClient and SFtpClient objects and the Sftp protocol version that are passed as parameters.</remark>
    public SFtpSession( SFtpClient sftpClient, SSHClient sshClient, int sftpVersion )
      : this( sftpClient, sshClient, sftpVersion, true )
    {
    }

    /// <summary>
    /// Constructs an instance of the SFtpSession class with the supplied SFtpClient and SSHClient instances.
    /// This constructor will optionally connect the session to the Sftp server. The SSHClient object must be be connected and authenticated.
    /// </summary>
    /// <param name="sshClient">The SSHClient instance that specifies the SSH connection to use.</param>
    /// <param name="sftpVersion">The minimum SFtp protocol version to use. If 0, the default version is used.</param>
    /// <param name="connect">Determines whether or not the SftpClient object should be connected to the SFTP server.</param>
    /// <remark>This constructor uses the SSHClient and SFtpClient objects and the Sftp protocol version that are passed as parameters. If you set the <paramref name="connect">connect</paramref> to false, you must explicitly call <see cref="Connect">Connect</see>.</remark>
    public SFtpSession( SFtpClient sftpClient, SSHClient sshClient, int sftpVersion, bool connect )
    {
      // A null SSHClient is rejected before anything is stored, because Connect and every path
      // helper read it without checking.
      if( sshClient == null )
        throw new ArgumentNullException( "sshClient" );

      SshClientInternal = sshClient;
      
      // A null SFtpClient is allowed and replaced by a fresh default instance, so
      // SftpClientInternal is never null after construction.
      if( sftpClient == null )
        sftpClient = new SFtpClient();

      SftpClientInternal = sftpClient;

      // Connecting here throws if the SSHClient isn't connected and authenticated, so a session
      // built with connect set to true is either connected or never returned.
      if( connect )
        Connect( sftpVersion );
    }
    #endregion

    #region IDisposable Members

    /// <summary>
    /// Deterministic disposal disconnects the SFtp client and suppresses the finalizer, so
    /// Disconnect runs only once through this path.
    /// </summary>
    public void Dispose()
    {
      Dispose( true );
      GC.SuppressFinalize( this );
    }

    /// <summary>
    /// The finalizer passes false so that no other managed object, including the SFtp client, is
    /// touched during finalization.
    /// </summary>
    ~SFtpSession()
    {
      Dispose( false );
    }

    /// <summary>
    /// Only a call with disposing set to true disconnects. Repeated calls do nothing once
    /// m_disposed is set.
    /// </summary>
    protected virtual void Dispose( bool disposing )
    {
      if( !m_disposed )
      {
        if( disposing )
        {
          // Release other managed resources here.
          Disconnect();
        }

        // Note that this is not thread safe.
        // Another thread could start disposing the
        // object after the managed resources are disposed,
        // but before m_disposed is True.
        m_disposed = true;
      }
    }

    /// <summary>
    /// Checks the flag under the connections lock. Only the Timeout and TraceWriter setters call
    /// it, so other members still work after disposal.
    /// </summary>
    private void CheckIfDisposed()
    {
      lock( m_connectionsLock )
      {
        if( m_disposed )
          throw new ObjectDisposedException( "SFtpSession" );
      }
    }

    #endregion

    #region Public methods

    /// <summary>
    /// Gets the SSHClient instance used by the session.
    /// </summary>
    /// <value>
    /// The SSHClient instance used by the session. Returns a null reference if a value hasn't been assigned.
    /// </value>
    /// <seealso cref="Xceed.SSH.Client.SSHClient">SSHClient</seealso>
    public SSHClient SshClient
    {
      get
      {
        return SshClientInternal;
      }
    }

    /// <summary>
    /// Gets the version number of the Sftp server protocol supported by server.
    /// </summary>
    /// <value>
    /// The version number of the Sftp server protocol supported by server.
    /// </value>
    public int SFtpServerProtocolVersion
    {
      get
      {
        // This forwards to the client and reflects the version negotiated by the last Connect.
        return SftpClientInternal.SFtpServerProtocolVersion;
      }
    }

    /// <summary>
    /// Gets the SFtpClient instance used by the session.
    /// </summary>
    /// <value>
    /// The SFtpClient instance used by the session.
    /// </value>
    /// <seealso cref="Xceed.SSH.Client.SFtpClient">SFtpClient</seealso>
    public SFtpClient SFtpClient
    {
      get
      {
        return SftpClientInternal;
      }
    }

    /// <summary>
    /// Gets a <see cref="System.Boolean">Boolean</see> that contains the session connection state
    /// </summary>
    /// <value>
    /// <see cref="System.Boolean">true</see> if the session is connected with the SSH server, otherwise <see cref="System.Boolean">false</see>.
    /// /// </value>
    public bool Connected
    {
      get
      {
        // The state comes from the SFtp client, not from the SSHClient, so it turns false after
        // Disconnect even while the SSH link stays up.
        return this.SftpClientInternal.Connected;
      }
    }

    /// <summary>
    /// Gets and sets the I/O timeout delay in seconds.
    /// </summary>
    /// <value>
    /// The number of seconds to check, if at least one channel has data, after each 10 ms round.
    /// When the specified number of seconds has elapsed with no activity, the method will timeout.
    /// 0 can be used to call Poll indefinitely.
    /// The default value is 30.
    /// </value>
    /// <exception cref="System.ArgumentOutOfRangeException">
    /// Thrown if the timeout value is negative.
    /// </exception> 
    /// <exception cref="System.ObjectDisposedException">
    /// Thrown if the object was previously disposed.
    /// </exception>
    public int Timeout
    {
      get
      {
        return this.m_timeout;
      }

      set
      {
        // Disposal is checked before the range, so a disposed session throws
        // ObjectDisposedException even for a negative value.
        this.CheckIfDisposed();

        // Zero is accepted and, as documented above, means no limit.
        if( value < 0 )
          throw new ArgumentOutOfRangeException( "The timeout value cannot be less than zero." );

        this.m_timeout = value;
      }
    }

    /// <summary>
    /// Gets or sets the TextWiter that will be used for debugging the session.
    /// </summary>
    /// <value>
    /// The TextWriter.
    /// </value>
    /// <exception cref="System.ObjectDisposedException">
    /// Thrown if the object was previously disposed.
    /// </exception>
    public TextWriter TraceWriter
    {
      get
      {
        return this.TraceWriterInternal;
      }

      set
      {
        // Setting the writer after disposal throws, but reading it still returns the last value.
        this.CheckIfDisposed();
        this.TraceWriterInternal = value;
      }
    }





    /// <summary>
    /// Opens a connection to the Sftp server. 
    /// You should call this method only if the session has been disconnected calling <see cref="Disconnect">Disconnect</see>.
    /// </summary>
    /// <remarks>
    /// By default, the connection is done using a suitable version of the Sftp protocol.
    /// </remarks>
    /// <exception cref="System.InvalidOperationException">
    /// Thrown if the supplied SSHClient object isn't authenticated.
    /// </exception>
    /// <exception cref="Xceed.SSH.Core.SSHDisconnectedException">
    /// Thrown if the supplied SSHClient object isn't connected.
    /// </exception>
    public void Connect()
    {
      // Zero lets the client choose its default protocol version.
      this.Connect( 0 );
    }

    /// <summary>
    /// Opens a connection to the Sftp server. You should call this method only if the session has been disconnected calling <see cref="Disconnect">Disconnect</see>.
    /// </summary>
    /// <param name="sftpVersion">The version number of the Sftp protocol to connect with. If 0, the default version is used.</param>
    /// <exception cref="System.InvalidOperationException">
    /// Thrown if the supplied SSHClient object isn't authenticated.
    /// </exception>
    /// <exception cref="Xceed.SSH.Core.SSHDisconnectedException">
    /// Thrown if the supplied SSHClient object isn't connected.
    /// </exception>
    public void Connect( int sftpVersion )
    {
      // The connection check comes before the authentication check, so a disconnected client
      // always reports SSHDisconnectedException and never InvalidOperationException.
      if( !this.SshClientInternal.Connected )
        throw new SSHDisconnectedException( "The supplied SSHClient object isn't connected. SSHClient.Connect() must be called before creating a SFtpSession." );

      if( !this.SshClientInternal.Authenticated )
        throw new InvalidOperationException( "The supplied SSHClient object isn't authenticated. SSHClient.Authenticate() must be called before creating a SFtpSession." );

      // The license is verified on every connect, including reconnects, before any SFtp traffic is
      // sent.
      Licenser.VerifyLicense();
      this.SftpClientInternal.Connect( this.SshClientInternal, sftpVersion );
    }

    /// <summary>
    /// Closes the connection to the Sftp server.
    /// </summary>
    public void Disconnect()
    {
      // There is no disposed or connected check here, so it is called as-is from Dispose and on an
      // already-closed session.
      this.SftpClientInternal.Disconnect();
    }




    /// <summary>
    /// Converts a path that uses the separator character used by this implementation
    /// to the separator character used by the server's FILE-SYSTEM.
    /// </summary>
    /// <param name="sftpPath">SFtp Path</param>
    /// <returns>FILE-SYSTEM Path</returns>
    public static string ToFileSystemPath( string sftpPath )
    {
      // Null and empty input both return an empty string, never null.
      if( string.IsNullOrEmpty( sftpPath ) )
        return string.Empty;

      // Only '/' is rewritten. For example, "a/b" becomes "a\b" when the separator is '\'.
      return sftpPath.Replace( '/', Xceed.Utils.Paths.Path.DirectorySeparatorChar );
    }

    /// <summary>
    /// Converts a path that uses the server's FILE-SYSTEM separator character
    /// to the separator used by this implementation.    
    /// </summary>
    /// <param name="fileSystemPath">FILE-SYSTEM Path</param>
    /// <returns>SFtp Path</returns>
    public static string ToSftpPath( string fileSystemPath )
    {
      // Null and empty input both return an empty string, never null.
      if( string.IsNullOrEmpty( fileSystemPath ) )
        return string.Empty;

      return fileSystemPath.Replace( Xceed.Utils.Paths.Path.DirectorySeparatorChar, '/' );
    }





    /// <summary>
    /// Convert an SFtp file's attributes to a FILE-SYSTEM file's attributes.
    /// </summary>
    /// <param name="attributes">SFtp file's attributes</param>
    /// <returns>FILE-SYSTEM file's attributes</returns>
    public static FileAttributes ToFileSystemFileAttributes( Attrs attributes )
    {
      // When no flag applies, the result stays zero and is then turned into Normal, except on the
      // early return below, which gives zero for a file.
      FileAttributes result = ( FileAttributes ) 0;

      // If the attributes contains Flags that doesn't use the Sftp protocol version of this session,
      // there's no valid information to convert but the item type, so return immediately.
      if( (attributes.ValidAttributeFlags & SFtpConstants.ValidAttributeFlags.FileAttributes ) == 0 )
        return ( attributes.Type == SFtpConstants.ItemType.Folder ) ? FileAttributes.Directory : result;

      // This assumes ValidFileAttributes and FileAttributes both have values whenever the
      // FileAttributes flag is set. If either is null, .Value throws.
      SFtpConstants.FileAttributeBits valid = attributes.ValidFileAttributes.Value;
      // Bits that the server didn't mark as valid are masked off, so an unsupported bit is never
      // reported as set.
      SFtpConstants.FileAttributeBits fileattrs = attributes.FileAttributes.Value & valid;

      if( ( fileattrs & SFtpConstants.FileAttributeBits.ReadOnly ) != 0 )
        result |= FileAttributes.ReadOnly;

      if( ( fileattrs & SFtpConstants.FileAttributeBits.Hidden ) != 0 )
        result |= FileAttributes.Hidden;

      if( ( fileattrs & SFtpConstants.FileAttributeBits.System ) != 0 )
        result |= FileAttributes.System;

      // Directory comes from the item type, not from an attribute bit, so it is set even when no
      // bit is valid.
      if( attributes.Type == SFtpConstants.ItemType.Folder )
        result |= FileAttributes.Directory;

      if( ( fileattrs & SFtpConstants.FileAttributeBits.Archive ) != 0 )
        result |= FileAttributes.Archive;

      if( ( fileattrs & SFtpConstants.FileAttributeBits.SparseFile ) != 0 )
        result |= FileAttributes.SparseFile;

      if( ( fileattrs & SFtpConstants.FileAttributeBits.Compressed ) != 0 )
        result |= FileAttributes.Compressed;

      if( ( fileattrs & SFtpConstants.FileAttributeBits.Encrypted ) != 0 )
        result |= FileAttributes.Encrypted;

      // Normal is used only when no other flag applies, which follows the System.IO convention
      // that Normal stands alone.
      if( result == 0 )
        result = FileAttributes.Normal;

      return result;
    }





    /// <summary>
    /// Convert FILE-SYSTEM file's attributes to an SFtp file's attributes.
    /// </summary>
    /// <param name="attributes">FILE-SYSTEM file's attributes</param>
    /// <returns>SFtp file's attributes</returns>
    public static SFtpConstants.FileAttributeBits ToSFtpFileAttributes( FileAttributes attributes )
    {
      // Directory and Normal have no SFtp bit here and are dropped. The folder state is carried by
      // the item type instead.
      SFtpConstants.FileAttributeBits result = ( SFtpConstants.FileAttributeBits ) 0;

      if( ( attributes & FileAttributes.ReadOnly ) != 0 )
        result |= SFtpConstants.FileAttributeBits.ReadOnly;

      if( ( attributes & FileAttributes.Hidden ) != 0 )
        result |= SFtpConstants.FileAttributeBits.Hidden;

      if( ( attributes & FileAttributes.System ) != 0 )
        result |= SFtpConstants.FileAttributeBits.System;

      if( ( attributes & FileAttributes.Archive ) != 0 )
        result |= SFtpConstants.FileAttributeBits.Archive;

      if( ( attributes & FileAttributes.SparseFile ) != 0 )
        result |= SFtpConstants.FileAttributeBits.SparseFile;

      if( ( attributes & FileAttributes.Compressed ) != 0 )
        result |= SFtpConstants.FileAttributeBits.Compressed;

      if( ( attributes & FileAttributes.Encrypted ) != 0 )
        result |= SFtpConstants.FileAttributeBits.Encrypted;

      return result;
    }

    /// <summary>
    /// Keeps the changes that a batch update staged in an item's cached attributes, and not yet
    /// written, in the attributes fetched from the server to replace them.
    /// </summary>
    /// <param name="info">Attributes fetched from the server</param>
    /// <param name="staged">The cached attributes</param>
    /// <returns>The fetched attributes</returns>
    internal static Attrs KeepStagedAttributes( Attrs info, Attrs staged )
    {
      SFtpConstants.ValidAttributeFlags forced = staged.ForcedValidAttributeFlags.GetValueOrDefault();

      if( ( forced & SFtpConstants.ValidAttributeFlags.FileAttributes ) != 0 )
      {
        info.FileAttributes = staged.FileAttributes;
        info.ValidFileAttributes = staged.ValidFileAttributes;
      }

      if( ( forced & SFtpConstants.ValidAttributeFlags.CreateTime ) != 0 )
        info.CreateDateTime = staged.CreateDateTime;

      if( ( forced & SFtpConstants.ValidAttributeFlags.AccessTime ) != 0 )
        info.AccessDateTime = staged.AccessDateTime;

      if( ( forced & SFtpConstants.ValidAttributeFlags.ModifyTime ) != 0 )
        info.ModifyDateTime = staged.ModifyDateTime;

      info.ForcedValidAttributeFlags = staged.ForcedValidAttributeFlags;

      return info;
    }
    #endregion

    #region Helper functions for session's objects

    #region FullName helpers

    /// <summary>
    /// Compute the full name (prepended path + name) from a path and a name.
    /// Otputs the parents path and name seperatly.
    /// Automatically adds a trailing separator if asked and the item is not the root.
    /// </summary>
    /// <param name="fullName"></param>
    /// <param name="parentFolder"></param>
    /// <param name="name"></param>
    /// <param name="addTrailingSeparator"></param>
    /// <returns></returns>
    public static string ComputeFullName(
      string absolutePath,
      out string parentFolder,
      out string name,
      bool addTrailingSeparator )
    {
      // Compute the item's name
      name = Xceed.Utils.Paths.Path.GetFileNameSimple( absolutePath );

      // Compute the item's parent path
      parentFolder = Xceed.Utils.Paths.Path.GetDirectoryNameSimple( absolutePath );

      // Make sure we get at least "\"
      if( string.IsNullOrEmpty( parentFolder ) )
        parentFolder = System.IO.Path.DirectorySeparatorChar.ToString();

      // Clean the orginal name
      string fullName = absolutePath.TrimStart( System.IO.Path.DirectorySeparatorChar ).TrimEnd( System.IO.Path.DirectorySeparatorChar );

      // Add the path prefix if the orginal name is not points to the root
      if( !string.IsNullOrEmpty( fullName ) )
      {
        // The result always starts with exactly one separator. For example, "\a\b\" becomes
        // "\a\b", or "\a\b\" when a trailing separator is asked for.
        fullName = System.IO.Path.DirectorySeparatorChar + fullName;
        if( addTrailingSeparator )
          fullName += System.IO.Path.DirectorySeparatorChar;
      }
      else
      {
        // A path made only of separators, or an empty path, maps to the root "\" and never gets a
        // second trailing separator.
        fullName = System.IO.Path.DirectorySeparatorChar.ToString();
      }

      return fullName;
    }

    /// <summary>
    /// Compute the full name (prepended path + name) from a path and a name.
    /// Fixes parentFolder path and namen.
    /// Automatically adds a trailing separator if asked.
    /// </summary>
    /// <param name="parentFolder"></param>
    /// <param name="name"></param>
    /// <param name="addTrailingSeparator"></param>
    /// <returns></returns>
    public static string ComputeFullName( ref string parentFolder, string name, bool addTrailingSeparator )
    {
      // Fix the parent path
      parentFolder = System.IO.Path.DirectorySeparatorChar + parentFolder.TrimStart( System.IO.Path.DirectorySeparatorChar ).TrimEnd( System.IO.Path.DirectorySeparatorChar );

      // Remove the start and end '\' characters from the item's name
      string fullName = parentFolder;

      // The check is needed only for the root. After the trim above, parentFolder ends with a
      // separator only when it is exactly "\".
      if( !fullName.EndsWith( System.IO.Path.DirectorySeparatorChar.ToString() ) )
        fullName = fullName + System.IO.Path.DirectorySeparatorChar;

      // The name is appended as given and isn't trimmed. For example, parent "a\" with name "f"
      // gives "\a\f".
      fullName = fullName + name;

      // Add the '\' at the end of the provided paths
      if( addTrailingSeparator )
        fullName += System.IO.Path.DirectorySeparatorChar;

      return fullName;
    }
    #endregion

    public string ComputeHostedFullName( FileSystemItem item )
    {
      // Prepare the hosted path
      StringBuilder hostedFullName = new StringBuilder( HostedFullNamePrefix );
      SSHClient client = this.SshClientInternal;
      hostedFullName.Append( client.HostName );
      if( client.Port != 22 )
      {
        hostedFullName.Append( ":" );
        hostedFullName.Append( client.Port );
      }

      // Compute the fullname
      hostedFullName.Append( item.FullName );

      // Reverse back slashes
      hostedFullName.Replace( '\\', '/' );

      return hostedFullName.ToString();
    }

    /// <summary>
    /// This is the reverse of ComputeHostedFullName. It returns false, with empty host and path and
    /// port 0, when the scheme is missing or there is no '/' after the host. A null input throws.
    /// </summary>
    public static bool TryParseHostedFullName( string hostedFullName, out string hostName, out int port, out string path )
    {
      // Default return valute
      bool returnValue = false;

      // Default values
      port = 0;
      hostName = path = string.Empty;

      if( hostedFullName.StartsWith( HostedFullNamePrefix, StringComparison.OrdinalIgnoreCase ) )
      {
        // Remove schema
        hostedFullName = hostedFullName.Substring( HostedFullNamePrefix.Length );

        // Split any server/port from the path
        string[] hostedWithPath = hostedFullName.Split( new char[] { '/' }, 2 );
        if( hostedWithPath.Length == 2 )
        {
          // Compute path part
          path = System.IO.Path.DirectorySeparatorChar + hostedWithPath[ 1 ].Replace( '/', System.IO.Path.DirectorySeparatorChar );

          // Split the server part
          string hostport = hostedWithPath[ 0 ];
          // The last ':' is used so that a host containing colons keeps all but the final segment.
          int portindex = hostport.LastIndexOf( ':' );
          if( portindex < 0 )
          {
            // Setting the index to Length + 1 makes the Substring below take the whole host part.
            portindex = hostport.Length + 1;
          }
          else
          {
            // When nothing follows the colon, or the text isn't a number, port stays 0 but the
            // colon is still removed from the host.
            portindex++;
            if( portindex < hostport.Length )
              int.TryParse( hostport.Substring( portindex ), out port );
          }

          // Compute the hostname
          hostName = hostport.Substring( 0, portindex - 1 );

          returnValue = true;
        }
      }

      return returnValue;
    }

    /// <summary>
    /// Calculates the Optimal stream buffer size based on the 
    /// channel and the sftpStream if it is not null.
    /// </summary>
    /// <returns>The optimal stream buffer size.</returns>
    public int ComputeStreamBufferSize( Stream stream )
    {
      // The channel comes from the current SFtp client and is dereferenced without a null check in
      // the static overload.
      SSHConnectionProtocolChannel channel = this.SFtpClient.Channel;
      // The SFtpStream is looked up through any wrapping pass-through streams. When there is none,
      // a guessed handle size is used.
      SFtpStream sftpStream = PassThroughStream.Find<SFtpStream>( stream );

      return ComputeStreamBufferSize( channel, sftpStream );
    }

    /// <summary>
    /// Calculates the Optimal stream buffer size based on the 
    /// channel and the sftpStream if it is not null.
    /// </summary>
    /// <param name="channel">The channel where the data will be sent to.</param>
    /// <param name="sftpStream">The sftpStream where the data will be sent to.</param>
    /// <returns>The optimal stream buffer size.</returns>
    public static int ComputeStreamBufferSize( SSHConnectionProtocolChannel channel, SFtpStream sftpStream )
    {
      // Packet TYPE size = 1

      // Request ID size = 4

      // Offset size = 8

      // Length size = 4

      // Additional header overhead = 9
      int size = 1 + 4 + 8 + 4 + 9;

      // The Handle size will vary
      if( sftpStream != null )
        size += SSHString.GetSize( sftpStream.Handle ); // add the sftpStream handle
      else
        size += ( 4 + 16 ); // Add 4 byte for the SSHString header and count 16 for the guess

      // The payload budget is the remote maximum packet length minus the write-request header. For
      // example, 32768 - (26 + 4 + 16) = 32722.
      long availableSpace = channel.MaximumRemotePacketLength - size;
      // The value is clamped to int before the cast so that a very large packet length can't
      // overflow into a negative size.
      int optimal = ( availableSpace <= int.MaxValue ) ? ( int ) availableSpace : int.MaxValue;

      // Make sure we are between the bounds
      if( optimal < MinimumStreamBufferSize )
        optimal = MinimumStreamBufferSize;

      // The result always lies in [8 KB, 256 KB], even when the remote packet length is smaller
      // than the header.
      if( optimal > MaximumStreamBufferSize )
        optimal = MaximumStreamBufferSize;

      return optimal;
    }

    #endregion

    #region Public static methods

    /// <summary>
    /// Determines whether an exception comes from an SFtp action and is an SSHException.
    /// </summary>
    /// <param name="exception">The exception to verify.</param>
    /// <returns>true if the exception is an SSHException, otherwise false.</returns>
    public static bool IsSSHException( System.Exception exception )
    {
      // Any subclass of SSHException counts, including status-response exceptions.
      return ( exception is Xceed.SSH.Core.SSHException );
    }

    #endregion

  }

  #region Obsolete classes

  /// <summary>
  /// Please use SFtpSession instead.
  /// </summary>
  [Obsolete( "The SFtpConnection class has been renamed to SFtpSession. Please change the name in your code. The class functionality is the same. Only the class name has changed." )]
  public class SFtpConnection:
    SFtpSession
  {
    /// <summary>
    /// Please use SFtpSession instead.
    /// </summary>
    /// <param name="sshClient"></param>
    public SFtpConnection( SSHClient sshClient )
      : base( sshClient )
    {
    }

    /// <summary>
    /// Please use SFtpSession instead.
    /// </summary>
    /// <param name="sshClient"></param>
    /// <param name="sftpVersion"></param>
    public SFtpConnection( SSHClient sshClient, int sftpVersion )
      : base( sshClient, sftpVersion )
    {
    }
  }
  #endregion

}
