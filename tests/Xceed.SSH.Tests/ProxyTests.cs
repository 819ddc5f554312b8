/*
 * Checks the proxy clients in two ways. End to end, it connects and authenticates to the test
 * server through each test proxy. Offline, it feeds canned HTTP proxy replies to
 * HttpProxyClient.Handshake through ProxyStream. Refusals surface as SSHProxyClientException; for
 * HTTP ones the InnerException is an HttpReplyException carrying the parsed reply. Handshake
 * returns the bytes that follow the proxy's reply, or null when none follow.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Xceed.SSH.Client;
using Xceed.SSH.Core;
using Xunit;

namespace Xceed.SSH.Tests
{
  /// <summary>
  /// Connections through the test proxies.
  /// </summary>
  public class ProxyTests
  {
    /// <summary>
    /// Each row gives a label, the host name the client connects to, and a factory so each run gets
    /// its own proxy client. Only the last row names the server as "localhost" instead of
    /// TestHosts.Host.
    /// </summary>
    public static IEnumerable<object[]> Proxies()
    {
      yield return new object[] { "HTTP with Basic credentials", TestHosts.Host, ( Func<ProxyClient> )( () => new HttpProxyClient( TestHosts.Host, TestHosts.HttpProxyPort, TestHosts.ProxyUser, TestHosts.ProxyPassword ) ) };
      yield return new object[] { "HTTP", TestHosts.Host, ( Func<ProxyClient> )( () => new HttpProxyClient( TestHosts.Host, TestHosts.HttpProxyNoAuthPort ) ) };
      yield return new object[] { "SOCKS4", TestHosts.Host, ( Func<ProxyClient> )( () => new SOCKS4ProxyClient( TestHosts.Host, TestHosts.SocksPort ) ) };
      yield return new object[] { "SOCKS5", TestHosts.Host, ( Func<ProxyClient> )( () => new SOCKS5ProxyClient( TestHosts.Host, TestHosts.SocksPort ) ) };
      yield return new object[] { "SOCKS5 with user and password", TestHosts.Host, ( Func<ProxyClient> )( () => new SOCKS5ProxyClient( TestHosts.Host, TestHosts.Socks5AuthPort, TestHosts.ProxyUser, TestHosts.ProxyPassword ) ) };
      yield return new object[] { "SOCKS5 with user and password, by host name", "localhost", ( Func<ProxyClient> )( () => new SOCKS5ProxyClient( TestHosts.Host, TestHosts.MicrosocksPort, TestHosts.ProxyUser, TestHosts.ProxyPassword ) ) };
    }

    [Theory]
    [MemberData( nameof( Proxies ) )]
    public void ConnectsThroughTheProxy( string kind, string serverHostName, Func<ProxyClient> createProxy )
    {
      SSHClient client = new SSHClient();
      client.Proxy = createProxy();
      // The proxy is set before Connect, so the connection to the server is made through it;
      // authentication then uses the server's user and password.
      client.Connect( serverHostName, TestHosts.OpenSSHPort );
      client.Authenticate( TestHosts.User, TestHosts.Password );

      // kind is passed as the failure message, so a failure names the row that failed.
      Assert.True( client.Authenticated, kind );
      client.Disconnect();
    }

    [Fact]
    public void RefusalsOfTheProxiesAreProxyExceptions()
    {
      // Wrong credentials, and a port that tinyproxy's ConnectPort list does not allow.
      HttpReplyException refusal = RefusalOf( new HttpProxyClient( TestHosts.Host, TestHosts.HttpProxyPort, TestHosts.ProxyUser, "wrong" ), TestHosts.OpenSSHPort ).InnerException as HttpReplyException;
      // Wrong credentials give a 4xx reply, which is typed ClientError.
      Assert.Equal( HttpReplyType.ClientError, refusal.Reply.Type );

      refusal = RefusalOf( new HttpProxyClient( TestHosts.Host, TestHosts.HttpProxyNoAuthPort ), TestHosts.SocksPort ).InnerException as HttpReplyException;
      // The proxy refuses the disallowed port with 403.
      Assert.Equal( 403, refusal.Reply.ReplyCode );

      // The SOCKS5 refusal carries no HTTP reply, so it is checked through the exception message
      // only.
      Assert.Contains( "Authentication failed", RefusalOf( new SOCKS5ProxyClient( TestHosts.Host, TestHosts.Socks5AuthPort, TestHosts.ProxyUser, "wrong" ), TestHosts.OpenSSHPort ).Message );
    }

    /// <summary>
    /// Connects to TestHosts.Host on port through proxy and returns the SSHProxyClientException
    /// that must be thrown; any other outcome fails the test.
    /// </summary>
    private static SSHProxyClientException RefusalOf( ProxyClient proxy, int port )
    {
      SSHClient client = new SSHClient();
      client.Proxy = proxy;

      return Assert.Throws<SSHProxyClientException>( () => client.Connect( TestHosts.Host, port ) );
    }

    [Fact]
    public void HttpRepliesAreParsed()
    {
      // A body of Content-Length bytes is the proxy's; what follows it is the server's.
      Assert.Equal( "SSH-2.0-x\r\n", Handshake( "HTTP/1.1 200 Connection established\r\nContent-Length: 5\r\n\r\nhelloSSH-2.0-x\r\n" ) );
      // With no bytes after the blank line, Handshake returns null rather than an empty array.
      Assert.Null( Handshake( "HTTP/1.0 200 OK\r\n\r\n" ) );

      // A 407 reply is parsed into its type, reason phrase, Content-Type and 4-byte body.
      HttpReply reply = HttpRefusal( "HTTP/1.1 407 Proxy Authentication Required\r\nContent-Type: text/html\r\nContent-Length: 4\r\n\r\ndeny" );
      Assert.Equal( HttpReplyType.ClientError, reply.Type );
      Assert.Equal( "Proxy Authentication Required", reply.ReasonPhrase );
      Assert.Equal( "text/html", reply.ContentType );
      Assert.Equal( "deny", Encoding.ASCII.GetString( reply.Content ) );

      // Status codes map to classes: 100 is Informational, 302 Redirection, 503 ServerError, and
      // 999, outside every known class, Invalid.
      Assert.Equal( HttpReplyType.Informational, HttpRefusal( "HTTP/1.1 100 Continue\r\n\r\n" ).Type );
      Assert.Equal( HttpReplyType.Redirection, HttpRefusal( "HTTP/1.1 302 Found\r\n\r\n" ).Type );
      Assert.Equal( HttpReplyType.ServerError, HttpRefusal( "HTTP/1.1 503 Unavailable\r\n\r\n" ).Type );
      Assert.Equal( HttpReplyType.Invalid, HttpRefusal( "HTTP/1.1 999 Odd\r\n\r\n" ).Type );

      // A reply that is not HTTP still throws SSHProxyClientException, but its InnerException is
      // another SSHProxyClientException rather than an HttpReplyException.
      SSHProxyClientException notHttp = Assert.Throws<SSHProxyClientException>( () => Handshake( "SSH-2.0-OpenSSH\r\n" ) );
      Assert.IsType<SSHProxyClientException>( notHttp.InnerException );

      // A reply that arrives over several reads, and server bytes that are not text.
      Assert.Equal( "deny", Encoding.ASCII.GetString( HttpRefusal( "HTTP/1.1 407 Denied\r\nContent-Length: 4\r\n\r\ndeny", 5 ).Content ) );
      // The bytes 0x00, 0x80 and 0xFF after the headers come back unchanged.
      Assert.Equal( "\u0000\u0080\u00ff", Handshake( "HTTP/1.1 200 OK\r\n\r\n\u0000\u0080\u00ff" ) );
    }

    private static HttpReply HttpRefusal( string replyText, int readSize = int.MaxValue )
    {
      // Handshake must fail, and the inner exception must be exactly HttpReplyException; its
      // parsed reply is returned.
      SSHProxyClientException exception = Assert.Throws<SSHProxyClientException>( () => Handshake( replyText, readSize ) );

      return Assert.IsType<HttpReplyException>( exception.InnerException ).Reply;
    }

    // The reply's characters are its bytes (Latin-1), as are those of the returned string.
    private static string Handshake( string replyText, int readSize = int.MaxValue )
    {
      // "server" and 22 are only the target that the request names; the request goes to
      // ProxyStream, which also supplies the reply.
      byte[] remaining = new HttpProxyClient( TestHosts.Host ).Handshake( new ProxyStream( replyText, readSize ), "server", 22 );

      // A null remainder stays null, so callers can tell that no server bytes followed.
      return ( remaining == null ) ? null : Encoding.Latin1.GetString( remaining );
    }

    /// <summary>
    /// Reads a proxy's reply, at most readSize bytes a read, and takes the request without keeping
    /// it.
    /// </summary>
    private class ProxyStream : MemoryStream
    {
      private int m_readSize;

      /// <summary>
      /// The MemoryStream is built not writable; the Write override below keeps the request from
      /// reaching it.
      /// </summary>
      public ProxyStream( string reply, int readSize )
        : base( Encoding.Latin1.GetBytes( reply ), false )
      {
        m_readSize = readSize;
      }

      public override int Read( byte[] buffer, int offset, int count )
      {
        // Each read is capped at m_readSize; the default int.MaxValue leaves reads uncapped.
        return base.Read( buffer, offset, Math.Min( count, m_readSize ) );
      }

      public override void Write( byte[] buffer, int offset, int count )
      {
      }
    }
  }
}
