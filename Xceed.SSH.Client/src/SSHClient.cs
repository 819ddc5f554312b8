/*
 * Wraps an SSHClientConnectionManager behind a small public API. Connect resolves the host and
 * builds a socket I/O provider and a connection manager, which takes the current Proxy and this
 * object's disconnect relay, and then connects. The Authenticate overloads forward to that manager
 * with the "ssh-connection" service name. Disconnect forwards as well. Connected, Authenticated
 * and the protocol getters read the manager, and they report false or null before the first
 * Connect.
 */
using System.Net;

using Xceed.SSH.Core;
using Xceed.SSH.Protocols;

namespace Xceed.SSH.Client
{
  /// <summary>
  /// An SSH connection to a server, connected with Connect and then authenticated with one of the
  /// Authenticate methods, on which SFtpClient and SFtpSession run.
  /// </summary>
  public class SSHClient
  {
    /// <summary>
    /// The service that every Authenticate overload asks for once the user is accepted.
    /// </summary>
    public const string ConnectionServiceName = "ssh-connection";

    protected SSHClientConnectionManager ConnectionManagerInternal;
    protected ProxyClient ProxyInternal;
    protected string HostNameInternal;
    protected int PortInternal;

    /// <summary>
    /// Raised by OnDisconnected with the manager's arguments unchanged; the reason arrives as a raw
    /// int.
    /// </summary>
    public event SSHTransportLayerProtocol.DisconnectedEventHandler Disconnected;

    public SSHClient()
    {
    }

    /// <summary>
    /// The proxy that the next Connect goes through; null connects directly.
    /// </summary>
    public ProxyClient Proxy
    {
      get
      {
        return this.ProxyInternal;
      }
      set
      {
        this.ProxyInternal = value;
      }
    }

    public string HostName
    {
      get
      {
        return this.HostNameInternal;
      }
    }

    public int Port
    {
      get
      {
        return this.PortInternal;
      }
    }

    public bool Connected
    {
      get
      {
        return ( this.ConnectionManagerInternal != null ) && this.ConnectionManagerInternal.Connected;
      }
    }

    public bool Authenticated
    {
      get
      {
        return ( this.ConnectionManagerInternal != null ) && this.ConnectionManagerInternal.Authenticated;
      }
    }

    public SSHConnectionProtocol ConnectionProtocol
    {
      get
      {
        return ( this.ConnectionManagerInternal == null ) ? null : this.ConnectionManagerInternal.ProtocolManager.GetProtocol<SSHConnectionProtocol>( false );
      }
    }

    public SSHTransportLayerProtocol TransportLayerProtocol
    {
      get
      {
        return ( this.ConnectionManagerInternal == null ) ? null : this.ConnectionManagerInternal.ProtocolManager.GetProtocol<SSHTransportLayerProtocol>( false );
      }
    }

    /// <summary>
    /// Opens the connection: key exchange and the "ssh-userauth" service.
    /// </summary>
    public void Connect( string hostName, int port )
    {
      IPEndPoint endPoint;
      string name;

      // Resolves hostName into the endpoint that the socket dials and the name that is given to
      // the provider.
      SocketIOProvider.ComputeIPEndPoint( hostName, port, out endPoint, out name );

      SocketIOProvider ioProvider = new SocketIOProvider();
      ioProvider.ServerEndPoint = endPoint;
      ioProvider.ServerHostName = name;

      SSHClientConnectionManager connectionManager = new SSHClientConnectionManager( ioProvider, new SSHProtocolProvider(), new SSHUtilityManager() );
      // The proxy value is copied here, so setting Proxy later affects only the next Connect.
      connectionManager.Proxy = this.ProxyInternal;
      connectionManager.Disconnected += this.OnDisconnected;
      connectionManager.CreateProtocolLayers();

      // Stored before connecting, so HostName, Port and Disconnect refer to this attempt even when
      // the Connect below fails.
      this.ConnectionManagerInternal = connectionManager;
      this.HostNameInternal = hostName;
      this.PortInternal = port;

      // A false result becomes an SSHException that names the host; exceptions thrown inside the
      // manager propagate unchanged.
      if( !connectionManager.Connect() )
        throw new SSHException( "The connection to '" + hostName + "' failed." );
    }

    public void Authenticate( string userName, string password )
    {
      // Needs a prior Connect, because ConnectionManagerInternal stays null until then.
      this.ConnectionManagerInternal.Authenticate( ConnectionServiceName, userName, password );
    }

    public void Authenticate( string userName, ISSHPublicKeyAuthenticationData publicKeyAuthenticationData )
    {
      this.ConnectionManagerInternal.Authenticate( ConnectionServiceName, userName, publicKeyAuthenticationData );
    }

    public void Authenticate( string userName, KeyBoardInteractiveAuthenticationHandler keyBoardInteractiveAuthenticationHandler )
    {
      this.ConnectionManagerInternal.Authenticate( ConnectionServiceName, userName, keyBoardInteractiveAuthenticationHandler );
    }

    /// <summary>
    /// The "none" method, which servers accept only for users without credentials.
    /// </summary>
    public void Authenticate( string userName )
    {
      this.ConnectionManagerInternal.Authenticate( ConnectionServiceName, userName );
    }

    public void Disconnect()
    {
      // Does nothing before the first Connect; otherwise it passes false, reason ByApplication
      // (11) and an "en" description to the manager.
      if( this.ConnectionManagerInternal != null )
        this.ConnectionManagerInternal.Disconnect( false, ( int )SSHDisconnectReason.ByApplication, "The client disconnects.", "en" );
    }

    private void OnDisconnected( bool remote, int reasonCode, string description, string languageTag )
    {
      // Copied to a local so that a handler removed on another thread between the check and the
      // call is not invoked as null.
      SSHTransportLayerProtocol.DisconnectedEventHandler handler = this.Disconnected;

      if( handler != null )
        handler( remote, reasonCode, description, languageTag );
    }
  }
}
