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
  /// Opens a tunnel through an HTTP proxy with a CONNECT request. It can send Basic credentials.
  /// </summary>
  public class HttpProxyClient : ProxyClient
  {
    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.HttpProxyClient class.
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
    public HttpProxyClient( string hostName )
      : this( hostName, 80 )
    {
    }


    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.HttpProxyClient class.
    //
    // Parameters:
    //   hostName:
    //     The host name of the proxy server.
    //
    //   userName:
    //     The HTTP Proxy credential username.
    //
    //   password:
    //     The HTTP Proxy credential password.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'hostName', 'userName', or password are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'hostName' or 'userName' are empty.
    //
    //   System.ArgumentOutOfRangeException:
    //     Thrown if 'port' is out of range.
    public HttpProxyClient( string hostName, string userName, string password )
      : this( hostName, 80, userName, password )
    {
    }


    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.HttpProxyClient class.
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
    public HttpProxyClient( string hostName, int port )
      : base( hostName, port )
    {
    }


    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.HttpProxyClient class.
    //
    // Parameters:
    //   hostName:
    //     The host name of the proxy server.
    //
    //   port:
    //     The port for the connection of the proxy server.
    //
    //   userName:
    //     The HTTP Proxy credential username.
    //
    //   password:
    //     The HTTP Proxy credential password.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'hostName', 'userName', or password are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'hostName' or 'userName' are empty.
    //
    //   System.ArgumentOutOfRangeException:
    //     Thrown if 'port' is out of range.
    public HttpProxyClient( string hostName, int port, string userName, string password )
      : base( hostName, port )
    {
      // Credentials are optional only through the constructors without them. When they are given,
      // the user name must be non-empty and the password non-null, though the password may be
      // empty.
      if( userName == null )
        throw new ArgumentNullException( "userName" );
      if( userName.Length == 0 )
        throw new ArgumentException( "The userName cannot be empty.", "userName" );
      if( password == null )
        throw new ArgumentNullException( "password" );

      m_userName = userName;
      m_password = password;
    }

    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.HttpProxyClient class.
    //
    // Parameters:
    //   address:
    //     The address of the proxy server.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'address' are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'address.AddressFamily' are not InterNetwork or InterNetworkV6.
    //
    //   System.ArgumentOutOfRangeException:
    //     Thrown if 'address.port' is out of range.
    public HttpProxyClient( IPEndPoint address )
      : base( address )
    {
    }


    // Summary:
    //     Initializes a new instance of the Xceed.SSH.Client.HttpProxyClient class.
    //
    // Parameters:
    //   address:
    //     The address of the proxy server.
    //
    //   userName:
    //     The HTTP Proxy credential username.
    //
    //   password:
    //     The HTTP Proxy credential password.
    //
    // Exceptions:
    //   System.ArgumentNullException:
    //     Thrown if 'address', 'userName', or password are null.
    //
    //   System.ArgumentException:
    //     Thrown if 'address.AddressFamily' are not InterNetwork or InterNetworkV6,
    //     or if 'userName' is empty.
    //
    //   System.ArgumentOutOfRangeException:
    //     Thrown if 'address.port' is out of range.
    public HttpProxyClient( IPEndPoint address, string userName, string password )
      : base( address )
    {
      if( userName == null )
        throw new ArgumentNullException( "userName" );
      if( userName.Length == 0 )
        throw new ArgumentException( "The userName cannot be empty.", "userName" );
      if( password == null )
        throw new ArgumentNullException( "password" );

      m_userName = userName;
      m_password = password;
    }


    // Summary:
    //     Sends a request for the establishment of a connection with a server to
    //     the HTTP Proxy.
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

      // Handshake sends CONNECT, parses the status line and headers, and discards any body the
      // proxy sent. Bytes received after the reply are returned so the caller can feed them to the
      // SSH layer.
      string connectCommand = this.BuildConnectCommand( hostName, port );
      byte[] sentBytes = Encoding.UTF8.GetBytes( connectCommand );

      try
      {
        socketStream.Write( sentBytes, 0, sentBytes.Length );

        ReceiveState state = new ReceiveState();

        byte[] remainingBuffer = null;
        string line = null;
        HttpReply reply = null;

        // Reads until the headers are complete. Zero bytes means the proxy closed the connection.
        do
        {
          int count = socketStream.Read( state.Buffer, 0, state.Buffer.Length );
          if( count == 0 )
          {
            throw new SSHProxyClientException( "An IO error occurred while receiving an HTTP proxy reply." );
          }

          // Bytes are decoded to text as Latin-1 for line parsing, one character a byte, so the
          // leftover bytes are re-encoded exactly.
          state.AddBuffer( count, null );

          while( ( line = state.ReadLine() ) != null )
          {
            if( reply == null )
              reply = new HttpReply();

            reply.AddLine( line );

            // The reply becomes complete at the blank line that ends the headers. Everything still
            // cached after that is body or tunnel data.
            if( reply.Type != HttpReplyType.Incomplete )
            {
              remainingBuffer = state.GetRemainingBuffer( null );

              if( ( remainingBuffer == null )
                || ( remainingBuffer.Length == 0 )
                || ( reply.ContentLength <= 0 ) )
              {
                break;
              }

              // Keeps at most Content-Length bytes as the body. For example, with 30 bytes left
              // over and a Content-Length of 20, 20 bytes go to the reply and 10 are returned as
              // tunnel data.
              int contentToStoreLength = remainingBuffer.Length;
              if( contentToStoreLength > reply.ContentLength )
                contentToStoreLength = reply.ContentLength;

              reply.AddContent( remainingBuffer, 0, contentToStoreLength );

              if( contentToStoreLength < remainingBuffer.Length )
              {
                byte[] oldRemainingBuffer = remainingBuffer;
                remainingBuffer = new byte[ oldRemainingBuffer.Length - contentToStoreLength ];
                Buffer.BlockCopy( oldRemainingBuffer, contentToStoreLength, remainingBuffer, 0, remainingBuffer.Length );
              }
              else
              {
                remainingBuffer = null;
              }
              break;
            }
          }
        }
        while( ( reply == null ) || ( reply.Type == HttpReplyType.Incomplete ) );

        int readCount = 0;

        // Keeps reading until the declared body has arrived. The read size is limited to the
        // missing body bytes.
        do
        {
          readCount = ( ( reply.Content == null ) ? 0 : reply.Content.Length );
          int bufferCount = Math.Min( state.Buffer.Length, reply.ContentLength - readCount );

          if( bufferCount == 0 )
            break;

          int count = socketStream.Read( state.Buffer, 0, bufferCount );
          if( count == 0 )
          {
            throw new SSHProxyClientException( "An IO error occurred while receiving an HTTP proxy reply." );
          }

          reply.AddContent( state.Buffer, 0, count );
        }
        while( readCount < reply.ContentLength );


        if( reply.Type == HttpReplyType.Success )
        {
          return remainingBuffer;
        }

        // Any completed reply that is not a 2xx, including a redirect, ends the handshake. The
        // exception carries the parsed reply.
        throw new HttpReplyException( reply );
      }
      catch( Exception e )
      {
        // Every failure, including argument-free IO errors and the HttpReplyException, reaches the
        // caller wrapped in SSHProxyClientException.
        throw new SSHProxyClientException( "An error occurred while communicating with the proxy server.", e );
      }
    }

    private string BuildConnectCommand( string hostName, int port )
    {
      StringBuilder buffer = new StringBuilder();

      buffer.Append( "CONNECT " );
      buffer.Append( hostName );
      buffer.Append( ":" );
      buffer.Append( port.ToString() );
      buffer.Append( " HTTP/1.1\r\n" );

      buffer.Append( "Host: " );
      buffer.Append( hostName );
      buffer.Append( "\r\n" );

      if( ( m_userName != null ) && ( m_userName.Length > 0 ) )
      {
        // Basic auth is "user:password" encoded as UTF-8 and then Base64. For example, "u:p"
        // becomes "dTpw".
        string credentials = ( m_userName ) + ":" + ( m_password );
        string base64Credentials = Convert.ToBase64String( Encoding.UTF8.GetBytes( credentials ) );

        // The same credentials are sent both as Authorization and as Proxy-Authorization.
        buffer.Append( "Authorization: Basic " );
        buffer.Append( base64Credentials );
        buffer.Append( "\r\n" );

        buffer.Append( "Proxy-Authorization: Basic " );
        buffer.Append( base64Credentials );
        buffer.Append( "\r\n" );
      }

      // The empty line ends the request headers. The proxy will not answer before it arrives.
      buffer.Append( "\r\n" );

      return buffer.ToString();
    }

    private string m_userName;
    private string m_password;

    /// <summary>
    /// Holds a fixed 4096-byte receive buffer and a text cache of the bytes received but not yet
    /// consumed.
    /// </summary>
    private class ReceiveState
    {
      public ReceiveState()
      {
      }

      public byte[] Buffer
      {
        get
        {
          return m_buffer;
        }
      }

      public void AddBuffer( int count, Encoding encoding )
      {
        if( count == 0 )
          throw new SSHProxyClientException( "Cannot add empty buffer." );

        if( count > m_buffer.Length )
          throw new SSHProxyClientException( "Byte count out of range." );

        if( encoding == null )
          encoding = Encoding.Latin1;

        m_cache.Append( encoding.GetString( m_buffer, 0, count ) );
      }

      public byte[] GetRemainingBuffer( Encoding encoding )
      {
        if( m_cache.Length == 0 )
          return null;

        if( encoding == null )
          encoding = Encoding.Latin1;

        return encoding.GetBytes( m_cache.ToString() );
      }

      public string ReadLine()
      {
        string s = m_cache.ToString();
        // Lines end at CR, and a directly following LF is consumed with it. A bare LF is not
        // treated as a line end. A CR that ends the cache waits for the next read, which may
        // start with its LF.
        int index = s.IndexOf( '\r' );

        if( ( index == -1 ) || ( index == ( s.Length - 1 ) ) )
          return null;

        try
        {
          return s.Substring( 0, index );
        }
        finally
        {
          // Removal runs in finally, after the substring is taken, so the returned line and its
          // terminator leave the cache together.
          if( ( s.Length > ( index + 1 ) ) && ( s[ index + 1 ] == '\n' ) )
            index++;

          m_cache.Remove( 0, index + 1 );
        }
      }

      private byte[] m_buffer = new byte[ 4096 ];
      private StringBuilder m_cache = new StringBuilder();
    }
  }
}
