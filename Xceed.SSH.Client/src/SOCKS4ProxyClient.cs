using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using System.Net;
using System.Net.Sockets;
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  /// <summary>
  /// Opens a tunnel through a SOCKS 4 proxy. When the target is a host name rather than an IPv4
  /// address, it uses the SOCKS 4a host name form.
  /// </summary>
  public class SOCKS4ProxyClient : ProxyClient
  {
    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.SOCKS4ProxyClient class.
    //
    // Parameters:
    //   hostName:
    //     The host name of the proxy server.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'hostName' are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'hostName' are empty.
    //
    //   System.ArgumentOutOfRangeException:
    //     Thrown if 'port' is out of range.
    public SOCKS4ProxyClient( string hostName )
      : this( hostName, 1080 )
    {
    }


    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.SOCKS4ProxyClient class.
    //
    // Parameters:
    //   hostName:
    //     The host name of the proxy server.
    //
    //   port:
    //     The port for the connection of the proxy server.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'hostName' are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'hostName' are empty.
    //
    //   System.ArgumentOutOfRangeException:
    //     Thrown if 'port' is out of range.
    public SOCKS4ProxyClient( string hostName, int port )
      : this( hostName, port, null )
    {
    }


    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.SOCKS4ProxyClient class.
    //
    // Parameters:
    //   hostName:
    //     The host name of the proxy server.
    //
    //   userId:
    //     The SOCKS 4 UserId
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'hostName' are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'hostName' is empty, or if 'userId' contains non-ASCII characters.
    //
    //   System.ArgumentOutOfRangeException:
    //     Thrown if 'port' is out of range.
    public SOCKS4ProxyClient( string hostName, string userId )
      : this( hostName, 1080, userId )
    {
    }


    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.SOCKS4ProxyClient class.
    //
    // Parameters:
    //   hostName:
    //     The host name of the proxy server.
    //
    //   port:
    //     The port for the connection of the proxy server.
    //
    //   userId:
    //     The SOCKS 4 UserId
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'hostName' are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'hostName' is empty, or if 'userId' contains non-ASCII characters.
    //
    //   System.ArgumentOutOfRangeException:
    //     Thrown if 'port' is out of range.
    public SOCKS4ProxyClient( string hostName, int port, string userId )
      : base( hostName, port )
    {
      // A null userId is allowed and stays null. The handshake then sends an empty ID.
      if( !TryGetAsciiBytes( userId, out m_userId ) )
        throw new ArgumentException( "must contain only ASCII compatible characters", "userId" );
    }


    // Summary:
    //     Sends a request for the establishment of a connection with a server to
    //     the SOCKS 4 Proxy Server
    //
    // Parameters:
    //   socketStream:
    //     The System.IO.Stream object attached to the System.Net.Sockets.Socket used
    //     for the connection.
    //
    //   hostName:
    //     The host name of the remote server.
    //
    //   port:
    //     The port of the remote server.
    //
    // Returns:
    //     An array of System.Byte that represent the bytes already read from the network
    //     socket stream.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'hostName' are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'hostName' are empty.
    //
    //   Xceed.SSH.Core.SSHProxyClientException:
    //     Thrown if a proxy exception occurred.
    public override byte[] Handshake( Stream socketStream, string hostName, int port )
    {
      if( hostName == null )
        throw new ArgumentNullException( "hostName" );
      if( hostName.Length == 0 )
        throw new ArgumentException( "The hostName cannot be empty.", "hostName" );

      IPAddress ipAddress;
      bool isIPAddress = IPAddress.TryParse( hostName, out ipAddress );

      // SOCKS 4 carries only 4-byte IPv4 addresses, so an IPv6 literal is rejected. Anything that
      // does not parse as an address is treated as a host name.
      if( isIPAddress && ( ipAddress.AddressFamily != AddressFamily.InterNetwork ) )
        throw new ArgumentException( "Must be an IPv4 address or hostname", "hostName" );

      // Throws OverflowException for ports outside 0 to 65535. It is not wrapped in a proxy
      // exception.
      ushort usPort = Convert.ToUInt16( port );
      byte[] requestDestAddr = isIPAddress
          ? ( ipAddress.GetAddressBytes() )
          : ( new byte[] { 0, 0, 0, 1 } );

      // Request layout: version 4, command, port (big-endian), 4 address bytes, then the user ID
      // and a NUL terminator. For example, port 22 is sent as 0x00 0x16.
      var requestPacket = new List<byte>() {
        0x04,
        0x01, //command code: connect
        ( byte )( usPort >> 8 ),
        ( byte )usPort,
        }.Concat( requestDestAddr )
        .Concat( ( m_userId ?? new byte[] { } ) )
        .Concat( new byte[] { 0x00 } );

      if( !isIPAddress )
      {
        byte[] asciiBytes;
        if( !TryGetAsciiBytes( hostName, out asciiBytes ) )
          throw CreateException( "Hostname must contain only ASCII characters" );

        requestPacket = requestPacket.Concat( asciiBytes ).Concat( new byte[] { 0x00 } );
      }

      socketStream.Write( requestPacket.ToArray(), 0, requestPacket.Count() );

      // The reply is always 8 bytes. Only its first two bytes are checked: a null version byte and
      // the status.
      var responsePacket = ForceReadBytes( socketStream, 8 );

      var responseHeader = responsePacket[ 0 ];
      var responseStatus = responsePacket[ 1 ];

      if( responseHeader != 0x00 )
        throw CreateException( "Unexpected response header byte. A null byte was expceted" );

      switch( responseStatus )
      {
        case 0x5A:
          // Nothing is read past the 8-byte reply, so no leftover bytes are handed to the caller.
          return null;
        case 0x5B:
          throw CreateException( "request rejected or failed" );
        case 0x5C:
          throw CreateException( "client is not running identd" );
        case 0x5D:
          throw CreateException( "client's identd could not confirm the user ID string in the request" );
        default:
          throw CreateException( "Unexpected server status value" );
      }
    }

    private byte[] ForceReadBytes( Stream stream, int nbBytes )
    {
      var buffer = new byte[ nbBytes ];

      int offset = 0;
      int readByteCount = 0;
      // Loops because one Read may return fewer bytes than requested. Reaching end of stream first
      // is an error.
      while( ( ( readByteCount = stream.Read( buffer, offset, nbBytes - offset ) ) != 0 ) )
      {
        offset += readByteCount;
        if( offset >= nbBytes )
          return buffer;
      }
      throw CreateException( "Unexpected end of stream while reading server response" );
    }

    private Exception CreateException( string description )
    {
      return new SSHProxyClientException( "SOCK4: {0}", description );
    }

    internal static bool TryGetAsciiBytes( string asciiString, out byte[] bytes )
    {
      bytes = null;
      // Null counts as valid and gives null bytes.
      if( asciiString == null ) return true;

      bytes = Encoding.ASCII.GetBytes( asciiString );

      // ASCII encoding replaces characters outside ASCII with '?'. The decoded text therefore
      // matches the input only when every character is ASCII.
      return ( Encoding.ASCII.GetString( bytes ) == asciiString );
    }

    private byte[] m_userId;
  }
}
