/*
 * Integration tests that drive SFtpClient against live test servers. SFtpFixture opens one
 * authenticated SSH connection and SFTP session, then makes a uniquely named folder under the home
 * folder. xUnit shares that fixture with every test in SFtpClientTests through IClassFixture, so
 * those tests use one client and keep their files inside that folder. Dispose lists the folder,
 * removes the regular files and subfolders it finds and then the folder itself, and closes the
 * SFTP session before the SSH connection. SFtpVersionTests opens its own connections instead: one
 * to the OpenSSH port, where version 3 is agreed, and one to the ProFTPD port, where version 6 is
 * used.
 */
using System;
using System.IO;
using System.Linq;
using Xceed.SSH.Client;
using Xceed.SSH.SFtp;
using Xunit;

namespace Xceed.SSH.Tests
{
  /// <summary>
  /// An SFTP session on the test sshd with a folder of its own under the home folder, emptied
  /// and removed at the end.
  /// </summary>
  public class SFtpFixture : IDisposable
  {
    /// <summary>
    /// The SSH connection the SFTP session runs over; Dispose closes it only after Client is
    /// disconnected.
    /// </summary>
    public SSHClient Ssh;
    public SFtpClient Client;
    /// <summary>
    /// A relative name, so it resolves against the login's home folder. The GUID in "N" form (32
    /// hex digits, no dashes) keeps folders of separate runs from colliding.
    /// </summary>
    public string Folder;

    public SFtpFixture()
    {
      // The SFTP session below is started over this connection, which is already logged in.
      this.Ssh = TestHosts.ConnectAndAuthenticate( TestHosts.OpenSSHPort );
      this.Client = new SFtpClient();
      this.Client.Connect( this.Ssh );
      this.Folder = "test-" + Guid.NewGuid().ToString( "N" );
      // Created once per test class; every path built by PathOf lies below it.
      this.Client.CreateDirectory( this.Folder, new Attrs() );
    }

    /// <summary>
    /// Joins with a forward slash, as SFTP paths use, and stays relative to home; for example
    /// PathOf("a.bin") gives "test-&lt;guid&gt;/a.bin".
    /// </summary>
    public string PathOf( string name )
    {
      return this.Folder + "/" + name;
    }

    /// <summary>
    /// Seeding Random with the length makes the content repeatable, so two calls with the same
    /// length return equal bytes.
    /// </summary>
    public static byte[] Data( int length )
    {
      byte[] data = new byte[ length ];
      new Random( length ).NextBytes( data );

      return data;
    }

    public void Dispose()
    {
      // ReadDirectory yields name responses, and SelectMany flattens all their entries into one
      // sequence before walking them.
      foreach( FilenameAttributesPair pair in this.Client.ReadDirectory( this.Folder ).SelectMany( response => response.FilenameAttributesPairs ) )
      {
        // The listing includes "." and "..", which stand for the folder itself and its parent, so
        // they are skipped; entries that are neither directories nor regular files are left alone.
        if( pair.Attributes.Type == SFtpConstants.ItemType.Directory && pair.Filename != "." && pair.Filename != ".." )
          this.Client.RemoveDirectory( this.PathOf( pair.Filename ) );
        else if( pair.Attributes.Type == SFtpConstants.ItemType.RegularFile )
          this.Client.RemoveFile( this.PathOf( pair.Filename ) );
      }

      // Runs only after the entries are removed, because a folder must be empty to be removed.
      this.Client.RemoveDirectory( this.Folder );
      // The SFTP session is closed before the SSH connection it runs over.
      this.Client.Disconnect();
      this.Ssh.Disconnect();
    }
  }

  /// <summary>
  /// SFtpClient on OpenSSH (version 3): paths, attributes, listing, upload, download, create, remove and rename.
  /// </summary>
  public class SFtpClientTests : IClassFixture<SFtpFixture>
  {
    private SFtpFixture m_fixture;
    private SFtpClient m_client;

    /// <summary>
    /// xUnit builds a new instance of this class for each test but passes the same fixture every
    /// time, so m_client is one shared session.
    /// </summary>
    public SFtpClientTests( SFtpFixture fixture )
    {
      m_fixture = fixture;
      m_client = fixture.Client;
    }

    [Fact]
    public void ResolvesPathsAndReadsAttributes()
    {
      Attrs attributes;
      // "." resolves to the home folder, and the out parameter also returns that folder's
      // attributes.
      string home = m_client.GetRealPath( ".", out attributes );
      Assert.Equal( "/home/" + TestHosts.User, home );
      Assert.Equal( SFtpConstants.ItemType.Directory, attributes.Type );
      // A relative name resolves against home, so the fixture's folder maps to home plus "/" plus
      // its name.
      Assert.Equal( home + "/" + m_fixture.Folder, m_client.GetRealPath( m_fixture.Folder, out attributes ) );

      string file = m_fixture.PathOf( "a.bin" );
      // Creates a 1000-byte file whose size and type are checked below.
      m_client.UploadFile( new MemoryStream( SFtpFixture.Data( 1000 ) ), file );

      Assert.True( m_client.FileExists( file ) );
      Assert.False( m_client.FileExists( m_fixture.PathOf( "missing" ) ) );
      Assert.True( m_client.FolderExists( m_fixture.Folder ) );
      Assert.False( m_client.FolderExists( m_fixture.PathOf( "missing" ) ) );

      // Even with ValidAttributeFlags.None, the asserts that follow expect size, type and modify
      // time to come back.
      attributes = m_client.GetFileAttributes( file, SFtpConstants.ValidAttributeFlags.None );
      Assert.Equal( 1000, attributes.Size );
      Assert.Equal( SFtpConstants.ItemType.RegularFile, attributes.Type );
      // Allows five minutes either way for clock skew between this machine and the sshd.
      Assert.InRange( attributes.ModifyDateTime.Value, DateTime.Now.AddMinutes( -5 ), DateTime.Now.AddMinutes( 5 ) );
      Assert.Equal( SFtpConstants.ItemType.Directory, m_client.GetFolderAttributes( m_fixture.Folder, SFtpConstants.ValidAttributeFlags.None ).Type );

      // GetHandleAttributes works on an open handle, which is closed right after so it does not
      // stay open on the shared session.
      byte[] handle = m_client.OpenReadHandle( file );
      Assert.Equal( 1000, m_client.GetHandleAttributes( handle, SFtpConstants.ValidAttributeFlags.Size ).Size );
      m_client.CloseHandle( handle );

      // A path that is not there has no attributes, and opening it is a status from the server.
      Assert.Null( m_client.GetFileAttributes( m_fixture.PathOf( "missing" ), SFtpConstants.ValidAttributeFlags.None ) );
      SFtpStatusResponseException exception = Assert.Throws<SFtpStatusResponseException>( () => m_client.OpenReadHandle( m_fixture.PathOf( "missing" ) ) );
      Assert.Equal( SFtpConstants.StatusResponse.NoSuchFile, exception.StatusResponse.Code );
    }

    [Fact]
    public void ListsAFolder()
    {
      // A subfolder of its own keeps the listing down to known entries, whatever files other tests
      // leave in the shared folder.
      string folder = m_fixture.PathOf( "list" );
      m_client.CreateDirectory( folder, new Attrs() );
      m_client.CreateFile( folder + "/one", new Attrs() );
      m_client.CreateFile( folder + "/two", new Attrs() );

      // Sorting makes the comparison independent of the order in which the server lists entries.
      string[] names = m_client.ReadDirectory( folder ).SelectMany( response => response.FilenameAttributesPairs ).Select( pair => pair.Filename ).OrderBy( name => name ).ToArray();

      Assert.Equal( new string[] { ".", "..", "one", "two" }, names );
      // Removed here because the fixture's cleanup does not remove the contents of subfolders.
      m_client.RemoveFile( folder + "/one" );
      m_client.RemoveFile( folder + "/two" );
      m_client.RemoveDirectory( folder );
    }

    [Fact]
    public void UploadsOverwritesAndAppends()
    {
      // Larger than the channel window (2 MB) and packet size, and than the sshd's rekey limit.
      byte[] data = SFtpFixture.Data( 3 * 1024 * 1024 + 17 );
      string file = m_fixture.PathOf( "up.bin" );

      // UploadFile returns the number of bytes written, here 3 * 1048576 + 17 = 3145745.
      Assert.Equal( data.Length, m_client.UploadFile( new MemoryStream( data ), file ) );
      // With false as the third argument, the first 10 bytes go to the end of the existing file,
      // as the next assert shows: the full data followed by data[0..10].
      m_client.UploadFile( new MemoryStream( data, 0, 10 ), file, false );
      Assert.Equal( data.Concat( data.Take( 10 ) ), this.Download( file ) );

      // With true the stream truncates, so after writing 100 and then 50000 bytes the file holds
      // exactly the first 50100 bytes, not the earlier 3 MB.
      using( Stream stream = m_client.OpenWriteStream( file, true ) )
      {
        stream.Write( data, 0, 100 );
        stream.Write( data, 100, 50000 );
        stream.Flush();
      }
      Assert.Equal( data.Take( 50100 ), this.Download( file ) );

      // This also truncates, so the single 20-byte write at offset 0 leaves a 20-byte file.
      byte[] handle = m_client.OpenWriteHandle( file, true );
      // The Begin/End pair writes data[5..25] at file offset 0, and EndWriteFile waits for the
      // request to complete.
      m_client.SFtp.EndWriteFile( m_client.SFtp.BeginWriteFile( handle, 0, data, 5, 20, null, null ) );
      m_client.CloseHandle( handle );
      Assert.Equal( data.Skip( 5 ).Take( 20 ), this.Download( file ) );
    }

    /// <summary>
    /// ToArray copies the whole contents whatever the stream's position, so no rewind is needed
    /// after the download.
    /// </summary>
    private byte[] Download( string file )
    {
      MemoryStream stream = new MemoryStream();
      m_client.DownloadFile( file, stream );

      return stream.ToArray();
    }

    [Fact]
    public void DownloadsSeeksAndReadsAhead()
    {
      // 1048579 bytes, so the file does not end on a power-of-two boundary.
      byte[] data = SFtpFixture.Data( 1024 * 1024 + 3 );
      string file = m_fixture.PathOf( "down.bin" );
      m_client.UploadFile( new MemoryStream( data ), file );
      Assert.Equal( data, this.Download( file ) );

      SFtpReadStream initialized = null;
      // Captures the stream passed in the event, so the test can check that it is the very object
      // OpenReadStream returns.
      InitializingSFtpReadStreamEventHandler handler = ( sender, e ) => initialized = e.Stream;
      m_client.InitializingSFtpReadStream += handler;

      using( Stream stream = m_client.OpenReadStream( file ) )
      {
        // Unsubscribed at once, so later opens on the shared client do not overwrite initialized.
        m_client.InitializingSFtpReadStream -= handler;
        Assert.Same( stream, initialized );
        Assert.Equal( data.Length, stream.Length );
        // Seeking to 500000 and reading 1000 bytes must give data[500000..501000], not bytes from
        // the start of the file.
        stream.Seek( 500000, SeekOrigin.Begin );

        byte[] buffer = new byte[ 1000 ];
        // ReadExactly keeps reading until the buffer is full and throws at end of stream, because
        // a single Read may return fewer bytes.
        stream.ReadExactly( buffer );
        Assert.Equal( data.Skip( 500000 ).Take( 1000 ), buffer );
        // Closed inside the using, so the Dispose that follows runs on an already closed stream
        // and must not fail.
        stream.Close();
      }

      byte[] handle = m_client.OpenReadHandle( file );
      // Reads 3000 bytes from offset 7 through the handle and compares them with data[7..3007].
      Assert.Equal( data.Skip( 7 ).Take( 3000 ), m_client.SFtp.EndReadFile( m_client.SFtp.BeginReadFile( handle, 7, 3000, null, null ) ) );
      m_client.CloseHandle( handle );
    }

    [Fact]
    public void CreatesRenamesSetsAttributesAndRemoves()
    {
      // A subfolder that the test removes itself at the end, as in ListsAFolder.
      string folder = m_fixture.PathOf( "made" );
      string file = folder + "/f.txt";
      m_client.CreateDirectory( folder, new Attrs() );
      m_client.CreateFile( file, new Attrs() );
      // Once renamed, the old name must no longer exist; the rest of the test uses the new one.
      m_client.RenameItem( file, folder + "/g.txt" );
      Assert.False( m_client.FileExists( file ) );

      Attrs attributes = new Attrs();
      // Octal 600 parsed with base 8 is 384, which is read and write for the owner only.
      attributes.Permissions = Convert.ToUInt32( "600", 8 );
      // Whole seconds, since version 3 sends times as seconds, so the value read back can compare
      // equal.
      attributes.AccessDateTime = attributes.ModifyDateTime = new DateTime( 2020, 1, 2, 3, 4, 5, DateTimeKind.Utc ).ToLocalTime();
      // Only the three flagged fields are sent; the other fields of attributes stay unset.
      m_client.SetFileAttributes( folder + "/g.txt", attributes, SFtpConstants.ValidAttributeFlags.Permissions | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.ModifyTime );

      Attrs read = m_client.GetFileAttributes( folder + "/g.txt", SFtpConstants.ValidAttributeFlags.None );
      // The mask keeps the low 12 permission bits and drops the file-type bits the server adds,
      // for example 0x8180 & 0xFFF = 0x180, which is octal 600.
      Assert.Equal( Convert.ToUInt32( "600", 8 ), read.Permissions & 0xFFF );
      Assert.Equal( attributes.ModifyDateTime, read.ModifyDateTime );

      m_client.RemoveFile( folder + "/g.txt" );
      m_client.RemoveDirectory( folder );
      Assert.False( m_client.FolderExists( folder ) );
    }
  }

  /// <summary>
  /// Version agreement, and a session at version 6 with ProFTPD, where the packets are laid
  /// out for version 6.
  /// </summary>
  public class SFtpVersionTests
  {
    [Fact]
    public void AgreesVersion3WithOpenSSHAndDisconnects()
    {
      // A connection of its own, because this test disconnects it.
      SSHClient ssh = TestHosts.ConnectAndAuthenticate( TestHosts.OpenSSHPort );
      SFtpClient client = new SFtpClient();
      client.Connect( ssh );

      Assert.True( client.Connected );
      // OpenSSH's sftp server speaks version 3.
      Assert.Equal( 3, client.SFtpServerProtocolVersion );
      client.Disconnect();
      Assert.False( client.Connected );
      ssh.Disconnect();
    }

    [Fact]
    public void WorksAtVersion6WithProFTPD()
    {
      SSHClient ssh = TestHosts.ConnectAndAuthenticate( TestHosts.ProFTPDPort );
      SFtpClient client = new SFtpClient();
      client.Connect( ssh, 0 );
      // The client and ProFTPD settle on version 6.
      Assert.Equal( 6, client.SFtpServerProtocolVersion );

      Attrs attributes;
      // No fixture here: the file goes straight into home under a unique name and is removed at
      // the end.
      string file = "v6-" + Guid.NewGuid().ToString( "N" );
      Assert.Equal( "/home/" + TestHosts.User + "/" + file, client.GetRealPath( file, out attributes ) );

      byte[] data = SFtpFixture.Data( 300000 );
      // This overload also takes the share mode, here DefaultWriteFileShare.
      client.UploadFile( new MemoryStream( data ), file, true, SFtpClient.DefaultWriteFileShare );
      MemoryStream downloaded = new MemoryStream();
      client.DownloadFile( file, downloaded );
      Assert.Equal( data, downloaded.ToArray() );
      // At version 6 each listing entry carries its size, which must match the 300000 bytes
      // uploaded.
      Assert.Contains( client.ReadDirectory( "." ).SelectMany( response => response.FilenameAttributesPairs ), pair => pair.Filename == file && pair.Attributes.Size == data.Length );

      attributes = new Attrs();
      attributes.ModifyDateTime = new DateTime( 2021, 6, 7, 8, 9, 10, DateTimeKind.Utc ).ToLocalTime();
      client.SetFileAttributes( file, attributes, SFtpConstants.ValidAttributeFlags.ModifyTime );
      // Asks for size and modify time; the type is checked as well, since version 6 attributes
      // always carry a type byte.
      attributes = client.GetFileAttributes( file, SFtpConstants.ValidAttributeFlags.Size | SFtpConstants.ValidAttributeFlags.ModifyTime );
      Assert.Equal( new DateTime( 2021, 6, 7, 8, 9, 10, DateTimeKind.Utc ).ToLocalTime(), attributes.ModifyDateTime );
      Assert.Equal( SFtpConstants.ItemType.RegularFile, attributes.Type );

      // Removed by hand, because no fixture cleans up after this test.
      client.RemoveFile( file );
      client.Disconnect();
      ssh.Disconnect();
    }
  }
}
