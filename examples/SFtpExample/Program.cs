using System;
using System.IO;
using Xceed.SSH.Client;
using Xceed.SSH.SFtp;

/// <summary>
/// Connects to an SSH server, authenticates by password, lists the home folder, uploads a local
/// file there and downloads it back.
/// Usage: SFtpExample host port user password localFile
/// </summary>
public static class Program
{
  public static void Main( string[] args )
  {
    SSHClient ssh = new SSHClient();
    ssh.Connect( args[ 0 ], int.Parse( args[ 1 ] ) );
    ssh.Authenticate( args[ 2 ], args[ 3 ] );

    SFtpClient sftp = new SFtpClient();
    sftp.Connect( ssh );
    Console.WriteLine( "Connected to {0}, SFTP version {1}", ssh.TransportLayerProtocol.ServerSSHIdentificationString, sftp.SFtpServerProtocolVersion );

    foreach( NameResponsePayload response in sftp.ReadDirectory( "." ) )
      foreach( FilenameAttributesPair pair in response.FilenameAttributesPairs )
        Console.WriteLine( "  {0,-10} {1,12} {2}", pair.Attributes.Type, pair.Attributes.Size, pair.Filename );

    string remoteName = Path.GetFileName( args[ 4 ] );

    using( FileStream local = File.OpenRead( args[ 4 ] ) )
      Console.WriteLine( "Uploaded {0} bytes to {1}", sftp.UploadFile( local, remoteName, true, SFtpClient.DefaultWriteFileShare ), remoteName );

    using( FileStream local = File.Create( args[ 4 ] + ".downloaded" ) )
      Console.WriteLine( "Downloaded {0} bytes to {1}", sftp.DownloadFile( remoteName, local ), local.Name );

    sftp.Disconnect();
    ssh.Disconnect();
  }
}
