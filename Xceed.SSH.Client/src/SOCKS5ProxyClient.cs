/*
 * Performs a SOCKS version 5 client handshake on an already open stream so that later traffic
 * reaches the target host and port through the proxy. Handshake offers authentication methods
 * through NegotiateAuthentication and runs Authenticate when the proxy picks username/password. It
 * then sends a TCP connect request with an IPv4, IPv6 or domain-name address and a big-endian
 * port, consumes the bound address in the reply, and turns any non-zero status into an exception.
 * ForceReadBytes does every read, and protocol errors are raised through CreateException as
 * SSHProxyClientException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  /// <summary>
  /// Provides the capability of tunneling a connection through a public SOCK5 
  /// proxy server as per RFC-1928 specifications.
  /// See: http://www.ietf.org/rfc/rfc1928.txt
  /// that connects to a known server host and port.
  /// </summary>
  public class SOCKS5ProxyClient : ProxyClient
  {
    #region private enums

    /// <summary>
    /// Method codes exactly as sent and received in the method-selection messages.
    /// </summary>
    private enum AuthMethod : byte
    {
      NoAuth           = 0x00,
      UsernamePassword = 0x02
    }

    private enum AddressType : byte
    {
      IPv4       = 0x01,
      DomainName = 0x03,
      IPv6       = 0x04,
    }

    #endregion

    #region private members

    /// <summary>
    /// NegotiateAuthentication treats a null m_userName as having no credentials.
    /// </summary>
    private byte[] m_userName;
    private byte[] m_password;

    #endregion

    #region constructors
    /// <summary>
    /// Uses 1080 as the proxy port when none is given.
    /// </summary>
    public SOCKS5ProxyClient( string hostName )
      : this( hostName, 1080 )
    {
    }

    public SOCKS5ProxyClient( string hostName, int port )
      : this( hostName, port, null, null )
    {
    }

    public SOCKS5ProxyClient( string hostName, string username, string password )
      : this( hostName, 1080, username, password )
    {
    }

    /// <summary>
    /// Credentials are converted once here, so a non-ASCII user name or password fails at
    /// construction rather than during the handshake.
    /// </summary>
    public SOCKS5ProxyClient( string hostName, int port, string userName, string password )
      : base( hostName, port )
    {
      if( !SOCKS4ProxyClient.TryGetAsciiBytes( userName, out m_userName ) )
        throw new ArgumentException( "must contain only ASCII compatible characters", "userName" );

      if( !SOCKS4ProxyClient.TryGetAsciiBytes( password, out m_password ) )
        throw new ArgumentException( "must contain only ASCII compatible characters", "password" );
    }    

    #endregion

    /// <summary>
    /// When implemented by a derived class, this method is called in response
    /// to the Connect event to initiate the handshake process between the 
    /// TCP client and its server using the specific proxy protocol.   
    /// </summary>
    /// <param name="socketStream">The network transport to issue the handshake on</param>
    /// <param name="hostName">The server hostname or IP address to handshake with.</param>
    /// <param name="port">The port on the server to connect to.</param>
    /// <returns>The handshake data, if there is any left over.</returns>
    [System.Diagnostics.CodeAnalysis.SuppressMessage( "Microsoft.Design", "CA1062:Validate arguments of public methods" )]
    public override byte[] Handshake( Stream socketStream, string hostName, int port )
    {
      if( hostName == null )
        throw new ArgumentNullException( "hostName" );
      if( hostName.Length == 0 )
        throw new ArgumentException( "The hostName cannot be empty.", "hostName" );

      bool validIPAddress = false;
      IPAddress ipAddress;
      // An IP literal is sent as raw address bytes; anything that does not parse as one is sent as
      // a domain name for the proxy to resolve.
      validIPAddress = IPAddress.TryParse( hostName, out ipAddress );

      if( validIPAddress == true )
      {
        if( ( ipAddress.AddressFamily != AddressFamily.InterNetwork ) &&
            ( ipAddress.AddressFamily != AddressFamily.InterNetworkV6 ) )
        {
          throw new ArgumentException( "Must be an IPv4, IPv6 address or hostname", "hostName" );
        }
      }

      // Covert the given parameters into values ready to be sent to the proxy server
      UInt16 forwardPort = System.Convert.ToUInt16( port );

      // Start Authentication negociation wit the proxy server
      AuthMethod authMethod = NegotiateAuthentication( socketStream );
      // If the proxy picks no-authentication, the username/password step is skipped even when
      // credentials were given.
      if( authMethod == AuthMethod.UsernamePassword )
      {
        Authenticate( socketStream );
      }

      List<byte> connectRequest = new List<byte>();
      connectRequest.Add( 5 );  // SOCKS Version
      connectRequest.Add( 1 );  // TCP Connect command
      connectRequest.Add( 0 );  // Reserved Header Byte

      if( validIPAddress == true )
      {
        bool isIPV6 = ( ipAddress.AddressFamily == AddressFamily.InterNetworkV6 );
        // Address type 0x04 is followed by 16 bytes and 0x01 by 4, which is what GetAddressBytes
        // returns for each family.
        connectRequest.Add( isIPV6 == true ? (byte) AddressType.IPv6 : (byte) AddressType.IPv4 );
        connectRequest.AddRange( ipAddress.GetAddressBytes() );
      }
      else
      {
        byte[] forwardHostName;
        if( SOCKS4ProxyClient.TryGetAsciiBytes( hostName, out forwardHostName ) == false )
          throw CreateException( "Hostname must contain only ASCII characters" );

        connectRequest.Add( (byte) AddressType.DomainName );
        
        // A domain name has a one-byte length prefix, so "example.com" goes out as 0x03, 11, then
        // its 11 bytes; Convert.ToByte throws OverflowException for names over 255 bytes.
        connectRequest.Add( System.Convert.ToByte( forwardHostName.Length ) );
        connectRequest.AddRange( forwardHostName );
      }

      // Port must be written big endian
      connectRequest.Add( (byte) ( forwardPort >> 8 ) );
      // For example, port 8080 (0x1F90) goes out as 0x1F followed by this low byte, 0x90.
      connectRequest.Add( (byte) forwardPort );

      socketStream.Write( connectRequest.ToArray(), 0, connectRequest.Count );

      // The reply begins with version, status, a reserved byte and an address type. The rest of
      // the reply is read before the checks below, so the stream is left just past the whole
      // reply.
      byte[] response = ForceReadBytes( socketStream, 4 );
      byte version = response[ 0 ];
      byte status = response[ 1 ];
      byte reserved = response[ 2 ];
      AddressType responseAddressType = (AddressType) response[ 3 ];

      // An unknown address type throws at once, because the length of the rest of the reply can't
      // be known.
      switch( responseAddressType )
      {
        case AddressType.IPv4:
          break;
        case AddressType.IPv6:
          break;
        case AddressType.DomainName:
          break;
        default:
          throw CreateException( "Connection response. Unsupported adress type. Must be an IPv4 address, IPv6 address or a Domain name" );
      }

      // The bound address and port are read only to consume them: a domain reply with length 9
      // consumes 1 + 9 bytes, then 2 port bytes.
      if( responseAddressType == AddressType.IPv4 )
      {
        ForceReadBytes( socketStream, 4 );
      }
      else if( responseAddressType == AddressType.IPv6 )
      {
        ForceReadBytes( socketStream, 16 );
      }
      else
      {
        byte[] addrLenBuffer = ForceReadBytes( socketStream, 1 );
        ForceReadBytes( socketStream, addrLenBuffer[ 0 ] );
      }

      ForceReadBytes( socketStream, 2 );

      if( version != 5 )
      {
        throw CreateException( "Unexpected SOCKS version. Expecting 5" );
      }

      if( reserved != 0 )
      {
        throw CreateException( "Unexpected response header byte. A null byte was expceted" );
      }

      // Success returns null, meaning the handshake left no extra data.
      if( status == 0 )
      {
        // request granted)
        return null;
      }
      else if( status == 1 )
      {
        throw CreateException( "general failure" );
      }
      else if( status == 2 )
      {
        throw CreateException( "connection not allowed by ruleset" );
      }
      else if( status == 3 )
      {
        throw CreateException( "network unreachable" );
      }
      else if( status == 4 )
      {
        throw CreateException( "host unreachable" );
      }
      else if( status == 5 )
      {
        throw CreateException( "connection refused by destination host" );
      }
      else if( status == 6 )
      {
        throw CreateException( "TTL expired" );
      }
      else if( status == 7 )
      {
        throw CreateException( "command not supported / protocol error" );
      }
      else if( status == 8 )
      {
        throw CreateException( "address type not supported" );
      }
      else
      {
        throw CreateException( "Unexpected server status value" );
      }
    }

    /// <summary>
    /// Sends version 5, a method count and the methods: [5, 1, 0] without credentials or [5, 2, 0,
    /// 2] with them. The proxy's choice must be one of those offered; any other value throws.
    /// </summary>
    private AuthMethod NegotiateAuthentication( Stream socketStream )
    {
      List<byte> authBytes = new List<byte>();
      authBytes.Add( 5 );

      if( m_userName == null )
      {
        authBytes.Add( 1 );
        authBytes.Add( (byte) AuthMethod.NoAuth );
      }
      else
      {
        authBytes.Add( 2 );
        authBytes.Add( (byte) AuthMethod.NoAuth );
        authBytes.Add( (byte) AuthMethod.UsernamePassword );
      }

      socketStream.Write( authBytes.ToArray(), 0, authBytes.Count );

      byte[] response = ForceReadBytes( socketStream, 2 );
      if( response[ 0 ] != 5 )
        throw CreateException( "Expecting SOCKS version 5 during Authentication negociation" );

      AuthMethod auth = (AuthMethod) response[ 1 ];
      if( m_userName == null )
      {
        if( auth != AuthMethod.NoAuth )
          throw CreateException( "When no username/password are provided, proxy server must support the no authentication scheme" );
      }
      else if( auth != AuthMethod.NoAuth && auth != AuthMethod.UsernamePassword )
      {
        throw CreateException( "Proxy server must support no authentication or username/password authentication" );
      }

      return auth;
    }

    /// <summary>
    /// Sends the username/password sub-negotiation: version 1, then the name length and bytes, then
    /// the password length and bytes, with a null password sent as length 0. Lengths over 255 throw
    /// OverflowException from Convert.ToByte. The reply must be version 1 with status 0.
    /// </summary>
    private void Authenticate( Stream socketStream )
    {
      List<byte> authBuffer = new List<byte>();

      authBuffer.Add( 1 );
      authBuffer.Add( System.Convert.ToByte( m_userName.Length ) );
      authBuffer.AddRange( m_userName );

      byte[] password = ( m_password != null ) ? m_password : new byte[ 0 ];
      authBuffer.Add( System.Convert.ToByte( password.Length ) );
      authBuffer.AddRange( password );

      socketStream.Write( authBuffer.ToArray(), 0, authBuffer.Count );

      byte[] response = ForceReadBytes( socketStream, 2 );

      if( response[ 0 ] != 1 )
      {
        throw CreateException( "Proxy Authentication: Expecting version " + (byte) 1 + " in server response" );
      }

      if( response[ 1 ] != 0 )
        throw CreateException( "Proxy Authentication failed" );
    }

    /// <summary>
    /// Read may return fewer bytes than asked for, so it keeps reading into the remaining part of
    /// the buffer until nbBytes have arrived; a zero return means the stream ended early and raises
    /// an exception.
    /// </summary>
    private byte[] ForceReadBytes( Stream stream, int nbBytes )
    {
      byte[] internalBuffer = new byte[ nbBytes ];
      int totalReadByteCount = 0;
      int readByteCount = 0;

      while( ( readByteCount = stream.Read( internalBuffer, totalReadByteCount, nbBytes - totalReadByteCount ) ) != 0 )
      {
        totalReadByteCount += readByteCount;
        if( totalReadByteCount >= nbBytes )
          return internalBuffer;
      }

      throw CreateException( "Unexpected end of stream while reading server response" );
    }

    /// <summary>
    /// Every message gets a "SOCK5: " prefix through the exception's format string.
    /// </summary>
    private Exception CreateException( string description )
    {
      return new SSHProxyClientException( "SOCK5: {0}", description );
    }
  }
}
