/*
 * Drives the folder and file view over a live SFTP test server. Each test builds SFtpFolder or
 * SFtpFile objects on one SFtpSession and checks the results through the view. For staged
 * attributes, it also reads the server directly through the fixture's SFtpClient. xUnit shares the
 * fixture across the class but builds a new class instance, and so a new session, for each test.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using Xceed.FileSystem;
using Xceed.SSH.Client;
using Xceed.SSH.SFtp;
using Xunit;

namespace Xceed.SSH.Tests
{
  /// <summary>
  /// The licence check, and the folder and file view of the test sshd, which
  /// begin behind the check: an SFtpClient connected directly, then a session on it.
  /// </summary>
  public class FileSystemTests : IClassFixture<SFtpFixture>
  {
    private SFtpFixture m_fixture;
    private SFtpSession m_session;

    public FileSystemTests( SFtpFixture fixture )
    {
      m_fixture = fixture;
      // The last argument is false here; LicenceCheckRefuses expects the same constructor with
      // true to throw LicenseException.
      m_session = new SFtpSession( fixture.Client, fixture.Ssh, 0, false );
    }

    [Fact]
    public void LicenceCheckRefuses()
    {
      Assert.Throws<LicenseException>( () => new SFtpSession( new SFtpClient(), m_fixture.Ssh, 0, true ) );
      // The licence key setter itself is also expected to throw LicenseException.
      Assert.Throws<LicenseException>( () => Xceed.SSH.Client.Licenser.LicenseKey = string.Empty );
    }

    [Fact]
    public void FolderViewListsCreatesRenamesAndDeletes()
    {
      AbstractFolder home = new SFtpFolder( m_session, "." );
      // GetFolder takes relative names and returns an object for a folder that need not exist yet,
      // which is why Exists is checked before Create.
      AbstractFolder folder = home.GetFolder( m_fixture.Folder ).GetFolder( "view" );
      Assert.False( folder.Exists );
      folder.Create();
      Assert.True( folder.Exists );
      Assert.Equal( FileAttributes.Directory, folder.Attributes );
      // The setter keeps the Directory flag, so setting Hidden reads back as Hidden | Directory.
      folder.Attributes = FileAttributes.Hidden;
      Assert.Equal( FileAttributes.Hidden | FileAttributes.Directory, folder.Attributes );

      folder.GetFile( "f.txt" ).Create();
      folder.GetFolder( "sub" ).Create();
      // The names are sorted because the test does not rely on the listing order.
      Assert.Equal( new string[] { "f.txt", "sub" }, folder.GetItems().Select( item => item.Name ).OrderBy( name => name ).ToArray() );
      Assert.Equal( "f.txt", Assert.Single( folder.GetFiles() ).Name );
      Assert.Equal( "sub", Assert.Single( folder.GetFolders() ).Name );

      // Renaming updates this same object, so Exists and the child lookup below resolve under the
      // new name.
      folder.Name = "renamed";
      Assert.True( folder.Exists );
      Assert.True( folder.GetFile( "f.txt" ).Exists );
      // The ten-minute range allows for a clock difference between the test machine and the
      // server.
      Assert.InRange( folder.LastWriteDateTime, DateTime.Now.AddMinutes( -5 ), DateTime.Now.AddMinutes( 5 ) );
      // Folder full names end with a separator: for a home of "/h/" and a fixture folder "t", the
      // parent reads "/h/t/".
      Assert.Equal( home.FullName + m_fixture.Folder + "/", folder.ParentFolder.FullName );
      Assert.True( folder.RootFolder.IsRoot );
      Assert.Equal( "/", folder.RootFolder.FullName );

      // The children are deleted first, and their folder last.
      folder.GetFile( "f.txt" ).Delete();
      folder.GetFolder( "sub" ).Delete();
      folder.Delete();
      Assert.False( folder.Exists );
    }

    [Fact]
    public void FileViewWritesReadsCopiesAndStagesAttributes()
    {
      AbstractFile file = new SFtpFile( m_session, m_fixture.PathOf( "view.txt" ) );
      byte[] data = SFtpFixture.Data( 70000 );

      file.Create();
      using( Stream stream = file.OpenWrite( true ) )
        stream.Write( data, 0, 100 );
      // CreateWrite writes all 70000 bytes; the size check shows they did not land after the 100
      // bytes written above.
      using( Stream stream = file.CreateWrite() )
        stream.Write( data );
      Assert.Equal( data.Length, file.Size );

      AbstractFile copy = new SFtpFile( m_session, m_fixture.PathOf( "copy.txt" ) );
      file.CopyTo( copy, false );
      using( Stream stream = copy.OpenRead() )
      {
        MemoryStream read = new MemoryStream();
        stream.CopyTo( read );
        Assert.Equal( data, read.ToArray() );
      }

      copy.Name = "moved.txt";
      // A fresh object on the new path confirms the rename on the server, not only in the view.
      Assert.True( new SFtpFile( m_session, m_fixture.PathOf( "moved.txt" ) ).Exists );

      // Changes made inside BeginUpdate/EndUpdate reach the server at the outermost EndUpdate.
      DateTime written = new DateTime( 2019, 3, 4, 5, 6, 7, DateTimeKind.Utc ).ToLocalTime();
      SFtpFile sftpFile = ( SFtpFile )file;
      sftpFile.BeginUpdate();
      file.LastWriteDateTime = written;
      Assert.False( file.Attributes.HasFlag( FileAttributes.ReadOnly ) );
      file.Attributes = FileAttributes.ReadOnly;
      // Read straight from the client, bypassing the view, the server still has the old
      // modification time while the batch is open.
      Assert.NotEqual( written, m_fixture.Client.GetFileAttributes( m_fixture.PathOf( "view.txt" ), SFtpConstants.ValidAttributeFlags.None ).ModifyDateTime );
      sftpFile.EndUpdate();
      Assert.Equal( written, m_fixture.Client.GetFileAttributes( m_fixture.PathOf( "view.txt" ), SFtpConstants.ValidAttributeFlags.None ).ModifyDateTime );

      string host, path;
      int port;
      // HostedFullName carries host, port and path; parsing it back yields the test host, the
      // server port and the file's FullName.
      Assert.True( SFtpSession.TryParseHostedFullName( file.HostedFullName, out host, out port, out path ) );
      Assert.Equal( TestHosts.Host, host );
      Assert.Equal( TestHosts.OpenSSHPort, port );
      Assert.Equal( file.FullName, path );

      file.Delete();
      Assert.False( file.Exists );
    }

    [Fact]
    public void ReadsAPuTTYKeyFromTheFileView()
    {
      AbstractFile file = new SFtpFile( m_session, m_fixture.PathOf( "key.ppk" ) );
      file.Create();
      // The key bytes come from a local file and reach the server through the view.
      using( Stream stream = file.OpenWrite( true ) )
        stream.Write( File.ReadAllBytes( Path.Combine( TestHosts.KeyFolder, "dsa_v2_plain.ppk" ) ) );

      // PuTTYPrivateKeyFile reads the key through the AbstractFile; "ssh-dss" is the DSA algorithm
      // name.
      using( PuTTYPrivateKeyFile key = new PuTTYPrivateKeyFile( file ) )
        Assert.Equal( "ssh-dss", key.PublicKeyAlgorithmString );
    }
  }
}
