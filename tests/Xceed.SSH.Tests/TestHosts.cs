/*
 * Supplies the tests with the address, ports and logins of the test servers. Each value is read
 * once, when the class is first used, from an environment variable, and falls back to a built-in
 * default when the variable is unset. Port values must parse as integers, or the type initializer
 * throws. Connect opens a client to Host on the given port, and ConnectAndAuthenticate also logs
 * it in with User and Password.
 */
using System;
using Xceed.SSH.Client;

namespace Xceed.SSH.Tests
{
  /// <summary>
  /// Where the test hosts of tests/hosts.sh are, and who logs in: environment variables, with the
  /// script's values as defaults.
  /// </summary>
  public static class TestHosts
  {
    public static readonly string Host = Setting( "SSH_TEST_HOST", "127.0.0.1" );
    public static readonly int OpenSSHPort = int.Parse( Setting( "SSH_TEST_PORT", "2222" ) );
    public static readonly int ProFTPDPort = int.Parse( Setting( "SFTP6_TEST_PORT", "2223" ) );
    public static readonly string User = Setting( "SSH_TEST_USER", "sshtest" );
    public static readonly string Password = Setting( "SSH_TEST_PASSWORD", "Passw0rd123" );
    public static readonly string KeyFolder = Setting( "SSH_TEST_KEYS", "/tmp/hosts/ppk" );
    public static readonly string KeyPassphrase = Setting( "SSH_TEST_KEY_PASSPHRASE", "PpkSecret1" );
    public static readonly string ProxyUser = Setting( "PROXY_TEST_USER", "proxyuser" );
    public static readonly string ProxyPassword = Setting( "PROXY_TEST_PASSWORD", "proxypass" );
    public static readonly int HttpProxyPort = int.Parse( Setting( "HTTP_PROXY_TEST_PORT", "8888" ) );
    public static readonly int HttpProxyNoAuthPort = int.Parse( Setting( "HTTP_PROXY_NOAUTH_TEST_PORT", "8889" ) );
    public static readonly int SocksPort = int.Parse( Setting( "SOCKS_TEST_PORT", "1080" ) );
    public static readonly int Socks5AuthPort = int.Parse( Setting( "SOCKS5_AUTH_TEST_PORT", "1081" ) );
    public static readonly int MicrosocksPort = int.Parse( Setting( "MICROSOCKS_TEST_PORT", "1082" ) );

    private static string Setting( string name, string defaultValue )
    {
      // The default is used only when the variable is unset; a variable set to an empty string is
      // returned as it is.
      return Environment.GetEnvironmentVariable( name ) ?? defaultValue;
    }

    public static SSHClient Connect( int port )
    {
      SSHClient client = new SSHClient();
      client.Connect( Host, port );

      return client;
    }

    /// <summary>
    /// Password login throws when the server refuses it, as
    /// AuthenticatesByPasswordAndRefusesAWrongOne shows.
    /// </summary>
    public static SSHClient ConnectAndAuthenticate( int port )
    {
      SSHClient client = Connect( port );
      client.Authenticate( User, Password );

      return client;
    }
  }
}
