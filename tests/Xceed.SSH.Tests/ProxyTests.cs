using System;
using System.Collections.Generic;
using Xceed.SSH.Client;
using Xceed.SSH.Core;
using Xunit;

namespace Xceed.SSH.Tests
{
  /// <summary>
  /// Connections through the test proxies (J6).
  /// </summary>
  public class ProxyTests
  {
    public static IEnumerable<object[]> Proxies()
    {
      yield return new object[] { "HTTP with Basic credentials", ( Func<ProxyClient> )( () => new HttpProxyClient( TestHosts.Host, TestHosts.HttpProxyPort, TestHosts.ProxyUser, TestHosts.ProxyPassword ) ) };
      yield return new object[] { "HTTP", ( Func<ProxyClient> )( () => new HttpProxyClient( TestHosts.Host, TestHosts.HttpProxyNoAuthPort ) ) };
      yield return new object[] { "SOCKS4", ( Func<ProxyClient> )( () => new SOCKS4ProxyClient( TestHosts.Host, TestHosts.SocksPort ) ) };
      yield return new object[] { "SOCKS5", ( Func<ProxyClient> )( () => new SOCKS5ProxyClient( TestHosts.Host, TestHosts.SocksPort ) ) };
      yield return new object[] { "SOCKS5 with user and password", ( Func<ProxyClient> )( () => new SOCKS5ProxyClient( TestHosts.Host, TestHosts.Socks5AuthPort, TestHosts.ProxyUser, TestHosts.ProxyPassword ) ) };
    }

    [Theory]
    [MemberData( nameof( Proxies ) )]
    public void ConnectsThroughTheProxy( string kind, Func<ProxyClient> createProxy )
    {
      SSHClient client = new SSHClient();
      client.Proxy = createProxy();
      client.Connect( TestHosts.Host, TestHosts.OpenSSHPort );
      client.Authenticate( TestHosts.User, TestHosts.Password );

      Assert.True( client.Authenticated, kind );
      client.Disconnect();
    }

    [Fact]
    public void RefusalOfTheHttpProxyIsAProxyException()
    {
      SSHClient client = new SSHClient();
      client.Proxy = new HttpProxyClient( TestHosts.Host, TestHosts.HttpProxyPort );

      SSHProxyClientException exception = Assert.Throws<SSHProxyClientException>( () => client.Connect( TestHosts.Host, TestHosts.OpenSSHPort ) );
      Assert.Contains( "407", exception.InnerException.Message );
    }
  }
}
