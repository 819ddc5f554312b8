/*
 * Integration tests of SSHClient against the OpenSSH test server. They cover connecting and
 * disconnecting, noticing a disconnection that the server starts, and logging in by password, by
 * PuTTY key file and by keyboard-interactive prompts. Most tests go through TestHosts.Connect or
 * ConnectAndAuthenticate and disconnect their own clients. The last test puts a local TCP relay
 * between client and server that passes bytes through, flips one bit of the server's key exchange
 * reply, and checks that the client refuses the connection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using Xceed.SSH.Client;
using Xceed.SSH.Core;
using Xunit;

namespace Xceed.SSH.Tests
{
  /// <summary>
  /// Connection and the four ways to log in, against the test sshd.
  /// </summary>
  public class SSHClientTests
  {
    /// <summary>
    /// Key files are found by base name in TestHosts.KeyFolder, with the .ppk extension added.
    /// </summary>
    private static string KeyFile( string name )
    {
      return Path.Combine( TestHosts.KeyFolder, name + ".ppk" );
    }

    [Fact]
    public void ConnectsDisconnectsAndReportsTheServersDisconnection()
    {
      SSHClient client = TestHosts.Connect( TestHosts.OpenSSHPort );
      Assert.True( client.Connected );
      Assert.StartsWith( "SSH-2.0-OpenSSH", client.TransportLayerProtocol.ServerSSHIdentificationString );
      client.Disconnect();
      Assert.False( client.Connected );

      // OpenSSH drops a connection that asks for a service other than ssh-userauth.
      client = TestHosts.Connect( TestHosts.OpenSSHPort );
      ManualResetEvent disconnected = new ManualResetEvent( false );
      bool remote = false;
      // The handler only records isRemote and signals the event that the test waits on below.
      client.Disconnected += delegate( bool isRemote, int reasonCode, string description, string languageTag ) { remote = isRemote; disconnected.Set(); };

      Assert.ThrowsAny<SSHException>( () => client.TransportLayerProtocol.RequestService( "no-such-service" ) );
      // Waits up to 10 seconds for the server's disconnect to arrive.
      Assert.True( disconnected.WaitOne( 10000 ) );
      Assert.True( remote );
      Assert.False( client.Connected );
    }

    [Fact]
    public void AuthenticatesByPasswordAndRefusesAWrongOne()
    {
      SSHClient client = TestHosts.ConnectAndAuthenticate( TestHosts.OpenSSHPort );
      Assert.True( client.Authenticated );
      client.Disconnect();

      client = TestHosts.Connect( TestHosts.OpenSSHPort );
      // A wrong password throws and leaves the client unauthenticated; the client is still
      // disconnected afterwards.
      Assert.ThrowsAny<SSHException>( () => client.Authenticate( TestHosts.User, "wrong" + TestHosts.Password ) );
      Assert.False( client.Authenticated );
      client.Disconnect();
    }

    [Theory]
    [InlineData( "rsa_v2_plain", null )]
    [InlineData( "dsa_v2_enc", "passphrase" )]
    public void AuthenticatesByPuTTYKey( string name, string passphrase )
    {
      using( FileStream stream = File.OpenRead( KeyFile( name ) ) )
      using( PuTTYPrivateKeyFile key = new PuTTYPrivateKeyFile( stream, ( passphrase == null ) ? null : TestHosts.KeyPassphrase ) )
      {
        SSHClient client = TestHosts.Connect( TestHosts.OpenSSHPort );
        client.Authenticate( TestHosts.User, key );
        Assert.True( client.Authenticated );
        client.Disconnect();
      }
    }

    [Fact]
    public void RefusesAWrongPassphraseAndAChangedKeyFile()
    {
      using( FileStream stream = File.OpenRead( KeyFile( "rsa_v2_enc" ) ) )
        Assert.Throws<SSHIncorrectPasswordException>( () => new PuTTYPrivateKeyFile( stream, "wrong" ) );

      string[] lines = File.ReadAllLines( KeyFile( "rsa_v2_plain" ) );
      int index = Array.FindIndex( lines, line => line.StartsWith( "Comment:" ) );
      // Appending to the Comment line changes data that the key file's MAC covers, so loading must
      // fail.
      lines[ index ] += "x";

      // The lines are joined back with "\n" in memory, so the file on disk is left unchanged.
      Assert.Throws<SSHPublicKeyAuthenticationDataException>( () => new PuTTYPrivateKeyFile( new MemoryStream( System.Text.Encoding.ASCII.GetBytes( string.Join( "\n", lines ) ) ) ) );
    }

    [Fact]
    public void AuthenticatesByKeyboardInteractive()
    {
      List<string> prompts = new List<string>();
      SSHClient client = TestHosts.Connect( TestHosts.OpenSSHPort );

      // The callback records each prompt and answers every one with the password.
      client.Authenticate( TestHosts.User, delegate( string userName, string name, string instruction, string languageTag, KeyboardInteractiveRequest[] requests )
      {
        foreach( KeyboardInteractiveRequest request in requests )
        {
          prompts.Add( request.Prompt );
          request.Response = TestHosts.Password;
        }
      } );

      Assert.True( client.Authenticated );
      // At least one of the recorded prompts must be the password prompt.
      Assert.Contains( "Password: ", prompts );
      client.Disconnect();
    }

    /// <summary>
    /// A relay to the sshd that changes the last byte of the server's key exchange reply: the
    /// signature of the exchange hash.
    /// </summary>
    [Fact]
    public async Task RefusesAHostKeySignatureThatDoesNotVerify()
    {
      // Port 0 lets the system pick a free port, which the client connects to below.
      TcpListener listener = new TcpListener( IPAddress.Loopback, 0 );
      listener.Start();

      Task relay = Task.Run( async () =>
      {
        using( TcpClient client = await listener.AcceptTcpClientAsync() )
        using( TcpClient server = new TcpClient( TestHosts.Host, TestHosts.OpenSSHPort ) )
        {
          Stream fromServer = server.GetStream();
          Stream toClient = client.GetStream();
          // Bytes from client to server are copied unchanged in the background.
          _ = client.GetStream().CopyToAsync( server.GetStream() );

          int value;
          // The identification line is passed on byte by byte up to and including its newline,
          // because binary packets follow it.
          while( ( value = fromServer.ReadByte() ) != '\n' )
            toClient.WriteByte( ( byte )value );
          toClient.WriteByte( ( byte )'\n' );

          byte[] packet;
          do
          {
            byte[] length = new byte[ 4 ];
            fromServer.ReadExactly( length );
            // Each packet is a 4-byte big-endian length followed by that many bytes, and the array
            // holds both; for example 00 00 01 2C means a 300-byte body in a 304-byte array.
            packet = new byte[ 4 + ( ( length[ 0 ] << 24 ) | ( length[ 1 ] << 16 ) | ( length[ 2 ] << 8 ) | length[ 3 ] ) ];
            length.CopyTo( packet, 0 );
            fromServer.ReadExactly( packet, 4, packet.Length - 4 );

            // Index 4 is the padding length and index 5 the message number, where 31 is the key
            // exchange reply. Random padding ends the packet, so Length - padding - 1 is the last
            // byte of the signature.
            if( packet[ 5 ] == 31 )
              packet[ packet.Length - packet[ 4 ] - 1 ] ^= 1;

            toClient.Write( packet );
          }
          while( packet[ 5 ] != 31 );

          await fromServer.CopyToAsync( toClient );
        }
      } );

      SSHClient sshClient = new SSHClient();
      // The client must reject the reply with SSHInvalidSignatureException and end up not
      // connected.
      Assert.Throws<SSHInvalidSignatureException>( () => sshClient.Connect( TestHosts.Host, ( ( IPEndPoint )listener.LocalEndpoint ).Port ) );
      Assert.False( sshClient.Connected );
      listener.Stop();
      // Gives the relay up to 5 seconds to finish, and the test does not fail if it takes longer.
      await Task.WhenAny( relay, Task.Delay( 5000 ) );
    }
  }
}
