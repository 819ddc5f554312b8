/*
 * Supplies the TCP streams an SSH connection manager reads and writes, optionally through a proxy.
 * DoConnect opens an IPv4 socket, binds it to LocalEndPoint when set, and connects either straight
 * to ServerEndPoint or to the proxy, whose handshake receives the host name and port. Bytes the
 * handshake read past its reply are replayed ahead of the network stream by PrefixedStream, which
 * InputStream prefers when present, while OutputStream always writes the raw network stream.
 * DoDisconnect closes and clears what DoConnect set; ComputeIPEndPoint resolves names to endpoints
 * and PrepareException turns socket timeouts into SSHTimeoutException.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.IO;

using Xceed.SSH.Core;
using Xceed.Utils.Streams;

namespace Xceed.SSH.Client
{
  public class SocketIOProvider : ISSHIOProvider
  {
    public IPEndPoint LocalEndPoint
    {
      get
      {
        return this.LocalEndPointInternal;
      }
      set
      {
        this.LocalEndPointInternal = value;
      }
    }

    public IPEndPoint ServerEndPoint
    {
      get
      {
        return this.ServerEndPointInternal;
      }
      set
      {
        this.ServerEndPointInternal = value;
      }
    }

    public string ServerHostName
    {
      get
      {
        return ( this.ServerHostNameInternal ?? this.ServerEndPoint.Address.ToString() );
      }
      set
      {
        this.ServerHostNameInternal = value;
      }
    }

    /// <summary>
    /// The connection manager is kept for PrepareException, which reads its ReceivePayloadTimeout.
    /// </summary>
    public void DoConnect( SSHConnectionManager connectionManager )
    {
      this.ConnectionManagerInternal = connectionManager;

      Socket socket = null;
      var proxy = connectionManager.Proxy;

      try
      {
        // InterNetwork limits the socket to IPv4, matching ComputeIPEndPoint's choice of an IPv4
        // address.
        socket = new Socket( AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp );
        if( this.LocalEndPointInternal != null )
        {
          socket.Bind( this.LocalEndPointInternal );
        }


        if( proxy != null )
        {
          socket.Connect( proxy.Address );
          // ownsSocket is false, so closing the stream leaves the socket open; DoDisconnect closes
          // both.
          this.NetworkStreamInternal = new NetworkStream( socket, FileAccess.ReadWrite, false );
          byte[] remaining = proxy.Handshake( this.NetworkStreamInternal, this.ServerHostName, this.ServerEndPointInternal.Port );

          // Bytes that the proxy client read past its reply are the server's first ones.
          if( remaining != null )
            this.InputStreamInternal = new PrefixedStream( this.NetworkStreamInternal, remaining );
        }
        else
        {
          socket.Connect( this.ServerEndPointInternal );
          this.NetworkStreamInternal = new NetworkStream( socket, FileAccess.ReadWrite, false );
        }

      }
      catch
      {
        // On failure the socket is closed and nulled before rethrowing, so the finally stores null
        // rather than a closed socket.
        if( socket != null )
        {
          socket.Close();
          socket = null;
        }

        throw;
      }
      finally
      {
        this.SocketInternal = socket;
      }
    }

    public void DoDisconnect()
    {
      this.InputStreamInternal = null;

      if( this.NetworkStreamInternal != null )
      {
        this.NetworkStreamInternal.Close();
        this.NetworkStreamInternal = null;
      }

      if( this.SocketInternal != null )
      {
        this.SocketInternal.Close();
        this.SocketInternal = null;
      }

      this.ConnectionManagerInternal = null;
    }

    public static void ComputeIPEndPoint( string hostName, int port, out IPEndPoint endPoint, out string name )
    {
      endPoint = null;
      name = null;

      if( string.IsNullOrEmpty( hostName ) )
      {
        throw new System.ArgumentException( "The server address cannot be null or empty.", "serverAddress" );
      }

      // IPEndPoint.MinPort and MaxPort bound the port to 0 through 65535.
      if( port < IPEndPoint.MinPort || port > IPEndPoint.MaxPort )
      {
        throw new ArgumentOutOfRangeException( "port", "The port number is out of range." );
      }

      try
      {
        // We first assume we are working with an IP address
        var address = IPAddress.Parse( hostName );
        endPoint = new IPEndPoint( address, port );
      }
      catch
      {
        IPHostEntry hostInfo = Dns.GetHostEntry( hostName );

        name = hostName;

        if( hostInfo.AddressList.Length == 0 )
        {
          throw new System.ArgumentException( "Cannot find IP address for the provided host name." );
        }

        // Try to get any IP v4 address
        foreach( IPAddress address in hostInfo.AddressList )
        {
          if( address.AddressFamily == AddressFamily.InterNetwork )
          {
            endPoint = new IPEndPoint( address, port );
            break;
          }
        }
      }
    }


    /// <summary>
    /// Replaces only an IOException wrapping a SocketException with TimedOut, by an
    /// SSHTimeoutException that carries the manager's ReceivePayloadTimeout and keeps the original
    /// as inner exception; anything else is left unchanged. It needs DoConnect to have set the
    /// connection manager.
    /// </summary>
    public void PrepareException( ref Exception exception, string format, params object[] args )
    {
      if( exception is IOException )
      {
        SocketException socketException = exception.InnerException as SocketException;

        if( ( socketException != null )
            && ( socketException.SocketErrorCode == SocketError.TimedOut ) )
        {
          string errorMessage = string.Format( format, args );

          exception = new SSHTimeoutException( this.ConnectionManagerInternal.ReceivePayloadTimeout, errorMessage, "data", exception );
        }
      }
    }

    public Stream InputStream
    {
      get
      {
        // Reads go through the prefix stream when the proxy left bytes over, otherwise straight to
        // the network stream.
        return this.InputStreamInternal ?? this.NetworkStreamInternal;
      }
    }

    public Stream OutputStream
    {
      get
      {
        return this.NetworkStreamInternal;
      }
    }

    public int InputStreamBufferSize
    {
      get
      {
        return 32768; // Not Used
      }
      set
      { }
    }

    protected SSHConnectionManager ConnectionManagerInternal;
    protected System.Net.IPEndPoint LocalEndPointInternal;
    protected System.Net.IPEndPoint ServerEndPointInternal;
    protected string ServerHostNameInternal;
    protected Socket SocketInternal;
    protected System.Net.Sockets.NetworkStream NetworkStreamInternal;
    protected Stream InputStreamInternal;

    /// <summary>
    /// Reads the given bytes first, then the inner stream.
    /// </summary>
    private class PrefixedStream : PassThroughStream
    {
      private MemoryStream m_prefix;

      public PrefixedStream( Stream inner, byte[] prefix )
        : base( inner )
      {
        m_prefix = new MemoryStream( prefix, false );
      }

      /// <summary>
      /// Drains the prefix first and falls through to the inner stream once it returns 0; a single
      /// call never mixes both sources, so it may return fewer bytes than requested.
      /// </summary>
      public override int Read( byte[] buffer, int offset, int count )
      {
        int read = m_prefix.Read( buffer, offset, count );

        return ( read > 0 ) ? read : base.Read( buffer, offset, count );
      }
    }
  }
}
