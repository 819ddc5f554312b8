/*
 * Drives the client side of an SSH connection: it stacks the transport, authentication and
 * connection protocols, opens the link, runs key exchange, requests the user-authentication
 * service, authenticates and tears everything down. Connect calls PerformConnect, lets the
 * transport protocol run its connection steps, then runs the first key exchange through this
 * class's own ISSHKeyExchangeProvider implementation before the service request. State moves
 * through the base class's try/end helpers, so Connect and Disconnect refuse to run when the
 * current state does not allow them. A disconnect can come from a caller, a failed Connect or
 * Authenticate, the transport protocol's Disconnected event or the packet stream ending; the last
 * two go to a thread-pool thread that calls Disconnect and raises Disconnected only when that call
 * actually disconnected. Connect reads the transport layer that CreateProtocolLayers stores, so
 * the layers are created first.
 */
using System;
using System.Threading;

using Xceed.SSH.Core;
using Xceed.SSH.Protocols;

namespace Xceed.SSH.Client
{
  public class SSHClientConnectionManager : SSHConnectionManager, ISSHKeyExchangeProvider
  {
    /// <summary>
    /// Set by CreateProtocolLayers; Disconnect writes the outgoing reason into it and then sets it
    /// to null, so it stays null until CreateProtocolLayers runs again.
    /// </summary>
    protected SSHTransportLayerProtocol TransportLayerInternal;
    /// <summary>
    /// When true, KeyExchange blocks after staging the server-to-client keys until the transport
    /// protocol signals NewKeysInstalledEvent, bounded by ReceivePayloadTimeout.
    /// </summary>
    protected bool WaitForServerKeysInternal;

    public SSHClientConnectionManager( ISSHIOProvider ioProvider, ISSHProtocolProvider protocolProvider, ISSHUtilityManager utilityManager ) :
      base( ioProvider, protocolProvider, utilityManager )
    {
      // Key exchange requests come back to this class's explicit interface implementation, which
      // Connect also calls directly for the first exchange.
      this.KeyExchangeProvider = this;
    }

    /// <summary>
    /// Raised on a thread-pool thread by OnDisconnectedThread, and only after a Disconnect call
    /// that returned true.
    /// </summary>
    public event Xceed.SSH.Protocols.SSHTransportLayerProtocol.DisconnectedEventHandler Disconnected;

    public bool WaitForServerKeys
    {
      get
      {
        return this.WaitForServerKeysInternal;
      }
      set
      {
        this.WaitForServerKeysInternal = value;
      }
    }

    /// <summary>
    /// Runs one key exchange round. The argument is cast to KeyExchangeInitializationPayload, so it
    /// must be that type or null; Connect passes null. The state is StartingKeyExchange for the
    /// whole round and the outer finally restores the earlier state whatever the outcome.
    /// </summary>
    void ISSHKeyExchangeProvider.KeyExchange( SSHPacketPayload serverKeyExchangeInitialization )
    {
      SSHConnectionManager.States previousState;

      lock( this.SynchronizingLock )
      {
        // The earlier state is read under the same lock that switches it, so RevertState puts back
        // exactly the value that was replaced.
        previousState = this.StateInternal;
        this.StateInternal = SSHConnectionManager.States.StartingKeyExchange;
      }

      try
      {
        TraceWriterInternal.WriteLine( "SSHClientConnectionManager.KeyExchange() initiating key exchange" );

        var serverKeyExchangeInitializationPayload
          = ( KeyExchangeInitializationPayload )serverKeyExchangeInitialization;

        SSHTransportLayerProtocol transportProtocol
           = this.ProtocolManagerInternal.GetProtocol<SSHTransportLayerProtocol>( true );

        // Clearing the staged server-to-client algorithms and keys under NewKeysLock means nothing
        // left from an earlier exchange stays pending while this one runs.
        lock( transportProtocol.NewKeysLock )
        {
          // Set the new algorithms to null they will be updated when the new keys are received
          transportProtocol.NewEncryptionAlgorithmServerToClient = null;
          transportProtocol.NewDataIntegrityAlgorithmServerToClient = null;
          transportProtocol.NewCompressionAlgorithmServerToClient = null;
          transportProtocol.NewEncryptionIVServerToClient = null;
          transportProtocol.NewEncryptionKeyServerToClient = null;
          transportProtocol.NewIntegrityKeyServerToClient = null;
        }

        try
        {
          byte[] sharedSecret, exchangeHash;
          ISSHKeyExchangeAlgorithm keyExchangeAlgorithm;
          ISSHPublicKeyAlgorithm publicKeyAlgorithm;
          ISSHEncryptionAlgorithm encryptionAlgorithmClientToServer, encryptionAlgorithmServerToClient;
          ISSHDataIntegrityAlgorithm dataIntegrityAlgorithmClientToServer, dataIntegrityAlgorithmServerToClient;
          ISSHCompressionAlgorithm compressionAlgorithmClientToServer, compressionAlgorithmServerToClient;

          // Negotiates against the server's init payload and returns the shared secret, the
          // exchange hash, and one algorithm per direction for encryption, integrity and
          // compression.
          transportProtocol.KeyExchange(
            serverKeyExchangeInitializationPayload,
            out sharedSecret,
            out exchangeHash,
            out keyExchangeAlgorithm,
            out publicKeyAlgorithm,
            out encryptionAlgorithmClientToServer,
            out encryptionAlgorithmServerToClient,
            out dataIntegrityAlgorithmClientToServer,
            out dataIntegrityAlgorithmServerToClient,
            out compressionAlgorithmClientToServer,
            out compressionAlgorithmServerToClient );

          TraceWriterInternal.WriteLine( "SSHClientConnectionManager.KeyExchange() key exchange completed:\r\n" +
                                         "  - key exchange: {0}\r\n" +
                                         "  - public key: {1}\r\n" +
                                         "  - encryption client to server: {2}\r\n" +
                                         "  - encryption server to client: {3}\r\n" +
                                         "  - mac client to server: {4}\r\n" +
                                         "  - mac server to client: {5}\r\n" +
                                         "  - compression client to server: {6}\r\n" +
                                         "  - compression server to client: {7}",
                                         keyExchangeAlgorithm.GetType().Name,
                                         publicKeyAlgorithm.GetType().Name,
                                         encryptionAlgorithmClientToServer.GetType().Name,
                                         encryptionAlgorithmServerToClient.GetType().Name,
                                         dataIntegrityAlgorithmClientToServer.GetType().Name,
                                         dataIntegrityAlgorithmServerToClient.GetType().Name,
                                         compressionAlgorithmClientToServer.GetType().Name,
                                         compressionAlgorithmServerToClient.GetType().Name );

          // Only the first exchange sets the session identifier; later re-keys keep that first
          // hash, and DeriveKeys receives it alongside the current exchange hash.
          if( this.SessionIdentifier == null )
            this.SessionIdentifier = exchangeHash;

          byte[] initialIVClientToServer;
          byte[] initialIVServerToClient;
          byte[] encryptionKeyClientToServer;
          byte[] encryptionKeyServerToClient;
          byte[] integrityKeyClientToServer;
          byte[] integrityKeyServerToClient;

          // Produces an IV, an encryption key and an integrity key for each direction from the
          // shared secret, the current hash and the session identifier.
          transportProtocol.DeriveKeys(
            sharedSecret,
            exchangeHash,
            this.SessionIdentifier,
            keyExchangeAlgorithm,
            out initialIVClientToServer,
            out initialIVServerToClient,
            out encryptionKeyClientToServer,
            out encryptionKeyServerToClient,
            out integrityKeyClientToServer,
            out integrityKeyServerToClient );

          // Client-to-server keys are applied at once through the packet I/O manager, while the
          // server-to-client set is only staged below; its installation is signalled back through
          // NewKeysInstalledEvent.
          transportProtocol.UseNewKeysClientToServer(
            PacketIOManagerInternal,
            sharedSecret,
            exchangeHash,
            keyExchangeAlgorithm,
            publicKeyAlgorithm,
            encryptionAlgorithmClientToServer,
            dataIntegrityAlgorithmClientToServer,
            compressionAlgorithmClientToServer,
            initialIVClientToServer,
            encryptionKeyClientToServer,
            integrityKeyClientToServer );

          lock( transportProtocol.NewKeysLock )
          {
            transportProtocol.NewEncryptionAlgorithmServerToClient = encryptionAlgorithmServerToClient;
            transportProtocol.NewDataIntegrityAlgorithmServerToClient = dataIntegrityAlgorithmServerToClient;
            transportProtocol.NewCompressionAlgorithmServerToClient = compressionAlgorithmServerToClient;
            transportProtocol.NewEncryptionIVServerToClient = initialIVServerToClient;
            transportProtocol.NewEncryptionKeyServerToClient = encryptionKeyServerToClient;
            transportProtocol.NewIntegrityKeyServerToClient = integrityKeyServerToClient;
          }
        }
        finally
        {
          // Set even when the exchange threw, so a thread waiting on NewKeysReceivedEvent is
          // released; in that case the staged fields keep the nulls written above.
          EventWaitHandle handle = transportProtocol.NewKeysReceivedEvent;
          if( handle != null )
            handle.Set();
        }

        if( this.WaitForServerKeysInternal )
        {
          this.TraceWriter.WriteLine( "SSHClientConnectionManager.KeyExchange() waiting for new server keys to be installed" );

          // WaitOne takes this value as milliseconds, and -1 waits without limit; if the event is
          // not set in time the round fails with SSHTimeoutException.
          int timeoutTime = this.ReceivePayloadTimeout;

          if( !transportProtocol.NewKeysInstalledEvent.WaitOne( timeoutTime ) )
          {
            string timeoutMessage = "SSHClientConnectionManager.KeyExchange()  timed out waiting for new server keys to be installed";
            this.TraceWriter.WriteLine( timeoutMessage );
            throw new SSHTimeoutException( timeoutTime, timeoutMessage );
          }
        }
      }
      catch( SSHKeyExchangeException )
      {
        //A key exchange exception means the ssh connection will be closed so we want to propagate the exception
        //to the upper layers and make sure the connection is disconnected.
        throw;
      }
      catch( RejectedSSHHostKeyException )
      {
        // Host key rejection is rethrown unchanged, like the two exception types around it, so
        // callers can tell it apart from a general key exchange failure.
        throw;
      }
      catch( SSHInvalidSignatureException )
      {
        //A key exchange exception means the ssh connection will be closed so we want to propagate the exception
        //to the upper layers and make sure the connection is disconnected.
        throw;
      }
      catch( Exception exception )
      {
        // Any other failure is wrapped so callers see one exception type with the cause as inner
        // exception; Connect relies on this type to send KeyExchangeFailed.
        throw new SSHKeyExchangeException( "An error occurred during key exchange. See the inner exception for details.", exception );
      }
      finally
      {
        // Runs on every path, including the rethrows above, so the StartingKeyExchange state never
        // outlives the call.
        this.RevertState( previousState );
      }
    }

    /// <summary>
    /// Stacks transport, authentication and connection protocols in that order on the manager
    /// returned by OnCreatingProtocolLayers, lets OnProtocolLayersCreated hook them, then keeps the
    /// transport layer for Connect and Disconnect.
    /// </summary>
    public void CreateProtocolLayers()
    {
      SSHProtocolManager protocolManager = this.OnCreatingProtocolLayers();

      var transportProtocol = protocolManager.LayerProtocol<SSHTransportLayerProtocol>( null, false );
      var authenticationProtocol = protocolManager.LayerProtocol<SSHAuthenticationProtocol>( transportProtocol, false );
      var connectionProtocol = protocolManager.LayerProtocol<SSHConnectionProtocol>( authenticationProtocol, false );

      // The base implementation subscribes OnDisconnected to the transport protocol's Disconnected
      // event; an override that skips it leaves transport disconnects unforwarded to Disconnect.
      this.OnProtocolLayersCreated( protocolManager );

      this.TransportLayerInternal = transportProtocol;
    }

    /// <summary>
    /// Returns false with no side effects when the state does not permit connecting. Otherwise it
    /// returns true only when connect, key exchange and the service request all succeed; on failure
    /// the finally block disconnects, and exceptions still propagate.
    /// </summary>
    public bool Connect()
    {
      bool result = false;

      // We only accept to connect when in the disconnected and connecting states.
      if( !this.TryStartConnectState() )
      {
        TraceWriterInternal.WriteLine( "SSHClientConnectionManager.Connect() denied. State: {0}", StateInternal );

        return result;
      }

      DateTime connectStartDateTime = DateTime.Now;

      TraceWriterInternal.WriteLine( "SSHClientConnectionManager.Connect() starting at {0}", connectStartDateTime );

      int reasonCode = ( int )SSHDisconnectReason.ByApplication;
      string description = "Connect() failed";
      string tag = string.Empty;

      try
      {
        // Subscribed before connecting so a stream that ends mid-connect still queues a
        // disconnect; Disconnect removes the handler again.
        PacketIOManagerInternal.PacketStreamEnded += this.OnPacketIOManagerPacketStreamEnded;

        // Connect to the server
        this.PerformConnect();

        SSHTransportLayerProtocol transportProtocol = this.TransportLayerInternal;

        // Let the protocol execute the connection steps
        transportProtocol.Connect( this );

        // Peform key exchange with the server
        (( ISSHKeyExchangeProvider )this).KeyExchange( null );

        this.ProtocolManagerInternal.GetProtocol<SSHAuthenticationProtocol>( true, true );

        // Requests the standard SSH user-authentication service by its protocol name once keys are
        // in place.
        transportProtocol.RequestService( "ssh-userauth" ); // RFC 4252.2

        result = true;
      }
      catch( SSHKeyExchangeException )
      {
        // Only a key exchange failure changes the reason sent on the cleanup disconnect; every
        // other failure keeps ByApplication.
        reasonCode = ( int )SSHDisconnectReason.KeyExchangeFailed;

        // We transmit the exception to upper layers to let them know of
        // transactional limitations of we are in the middle of a connection
        // transaction.
        throw;
      }
      finally
      {
        // EndConnectingState's return value replaces result, so a false from it also leads to the
        // cleanup disconnect.
        result = this.EndConnectingState( result );

        if( !result )
        {
          // A local disconnect (remote false), so the reason code, the fixed description and the
          // empty tag are stored on the transport layer.
          this.Disconnect( false, reasonCode, description, tag );
        }
      }

      return result;
    }

    /// <summary>
    /// Returns false and does nothing when TryStartDisconnectState refuses, which is how
    /// OnDisconnectedThread knows whether this call actually disconnected.
    /// </summary>
    public bool Disconnect( bool remote, int reasonCode, string description, string languageTag )
    {
      bool result = false;

      bool isForceDisconnect = this.TryStartDisconnectState();

      if( !isForceDisconnect )
      {
        TraceWriterInternal.WriteLine( "SSHClientConnectionManager.Disconnect() denied. State: {3}. Remote: {0} Reason: {1}/{2}", remote, reasonCode, description, StateInternal );
        return result;
      }

      TraceWriterInternal.WriteLine( "SSHClientConnectionManager.Disconnect() starting. Remote: {0} Reason: {1}/{2}", remote, reasonCode, description );

      try
      {
        PacketIOManagerInternal.PacketStreamEnded -= this.OnPacketIOManagerPacketStreamEnded;

        if( TransportLayerInternal != null )
        {
          // For a remote disconnect the reason fields are reset to zero and empty strings, so the
          // values passed in are only logged; for a local one they are stored.
          if( remote )
          {
            TransportLayerInternal.DisconnectReasonCode = 0;
            TransportLayerInternal.DisconnectDescription = string.Empty;
            TransportLayerInternal.DisconnectLanguageTag = string.Empty;
          }
          else
          {
            TransportLayerInternal.DisconnectReasonCode = reasonCode;
            TransportLayerInternal.DisconnectDescription = description;
            TransportLayerInternal.DisconnectLanguageTag = languageTag;
          }
        }

        // Dropped before PerformDisconnect so the reference is gone even if that call throws.
        TransportLayerInternal = null;

        try
        {
          // Errors here are logged with their whole inner-exception chain and otherwise ignored,
          // so result still becomes true and the state still ends.
          this.PerformDisconnect( isForceDisconnect );
        }
        catch( Exception exception )
        {
          TraceWriterInternal.WriteLine( "SSHClientConnectionManager.Disconnect(): PerformDisconnect() threw an exception but it can be safely ignored. Client will still disconnect. Exception log is below." );
          TraceWriterInternal.WriteLine( "  {0}: {1}\n{2}", exception.GetType().FullName, exception.Message, exception.StackTrace );
          exception = exception.InnerException;
          while( exception != null )
          {
            TraceWriterInternal.WriteLine( "  Inner exception: {0}: {1}\n{2}", exception.GetType().FullName, exception.Message, exception.StackTrace );
            exception = exception.InnerException;
          }
        }

        result = true;
      }
      finally
      {
        // In a finally so the disconnecting state is always ended, even when something above
        // throws.
        this.EndDisconnectingState();
        var stopDateTime = DateTime.Now;

        TraceWriterInternal.WriteLine( "SSHClientConnectionManager.Disconnect() completed at {0} with {1} result", stopDateTime, result );
      }

      return result;
    }

    /// <summary>
    /// Password authentication. Each overload runs OnAuthenticateStarting, looks up the layers,
    /// calls the protocol and reports the outcome to OnAuthenticateEnded in finally; a lost link or
    /// timeout first disconnects, then rethrows the original exception.
    /// </summary>
    public virtual void Authenticate( string serviceName, string userName, string password )
    {
      bool authenticated = false;

      this.OnAuthenticateStarting();
      try
      {
        SSHProtocolManager protocolManager = this.ProtocolManager;
        ISSHTransportLayerProtocol transportProtocol = protocolManager.GetProtocol<ISSHTransportLayerProtocol>( true );
        SSHAuthenticationProtocol authenticationProtocol = protocolManager.LayerProtocol<SSHAuthenticationProtocol>( transportProtocol, true );

        authenticationProtocol.Authenticate( serviceName, userName, password );

        authenticated = true;
      }
      catch( SSHDisconnectedException )
      {
        // ConnectionLost (10) with remote set to true. The reason values are therefore not stored on
        // the transport layer. The exception is rethrown after the disconnect.
        this.Disconnect( true, ( int )SSHDisconnectReason.ConnectionLost, "During a call to Authenticate(), the remore host closed the connection.", "en" );
        throw;
      }
      catch( SSHTimeoutException )
      {
        // A timeout is treated like a lost link: the connection is closed before the exception
        // reaches the caller.
        this.Disconnect( true, ( int )SSHDisconnectReason.ConnectionLost, "During a call to Authenticate(), a timeout occurred.", "en" );
        throw;
      }
      finally
      {
        this.OnAuthenticateEnded( authenticated );
      }
    }

    /// <summary>
    /// Public-key authentication; the protocol lookup runs before OnAuthenticateStarting here, so a
    /// failure in it reaches neither hook, and the transport's PublicKeyAlgorithmFactory is passed
    /// along with the key data.
    /// </summary>
    public virtual void Authenticate( string serviceName, string userName, ISSHPublicKeyAuthenticationData publicKeyAuthenticationData )
    {
      SSHProtocolManager protocolManager = this.ProtocolManager;
      var transportProtocol = protocolManager.GetProtocol<ISSHTransportLayerProtocol>( true );

      bool authenticated = false;

      this.OnAuthenticateStarting();
      try
      {
        var authenticationProtocol = protocolManager.LayerProtocol<SSHAuthenticationProtocol>( transportProtocol, true );
        var publicKeyAlgorithmFactory = transportProtocol.PublicKeyAlgorithmFactory;

        authenticationProtocol.Authenticate( serviceName, userName, publicKeyAlgorithmFactory, publicKeyAuthenticationData );

        authenticated = true;
      }
      catch( SSHDisconnectedException )
      {
        this.Disconnect( true, ( int )SSHDisconnectReason.ConnectionLost, "During a call to Authenticate(), the remore host closed the connection.", "en" );
        throw;
      }
      catch( SSHTimeoutException )
      {
        this.Disconnect( true, ( int )SSHDisconnectReason.ConnectionLost, "During a call to Authenticate(), a timeout occurred.", "en" );
        throw;
      }
      finally
      {
        this.OnAuthenticateEnded( authenticated );
      }

      return;
    }

    /// <summary>
    /// Keyboard-interactive authentication; a null handler is passed on as null, otherwise it is
    /// wrapped in the protocol's own delegate type.
    /// </summary>
    public virtual void Authenticate( string serviceName, string userName, KeyBoardInteractiveAuthenticationHandler keyBoardInteractiveAuthenticationHandler )
    {
      SSHProtocolManager protocolManager = this.ProtocolManager;
      var transportProtocol = protocolManager.GetProtocol<ISSHTransportLayerProtocol>( true );

      bool authenticated = false;

      this.OnAuthenticateStarting();
      try
      {
        var authenticationProtocol = protocolManager.LayerProtocol<SSHAuthenticationProtocol>( transportProtocol, true );
        SSHAuthenticationProtocol.KeyBoardInteractiveAuthenticationHandler keyboardHandler = null;

        if( keyBoardInteractiveAuthenticationHandler != null )
        {
          // Convert our callback to an internal managed class
          keyboardHandler = delegate(
            string _userName,
            UserAuthenticationKeyboardInteractiveInfoRequestPayload requestPayload,
            UserAuthenticationKeyboardInteractiveInfoResponsePayload responsePayload )
        {
          // NumPrompts drives both loops, so Prompts, Echoes and Responses must hold at least that
          // many entries. Example: 2 prompts make two requests seeded with the current responses,
          // the caller sets each Response, and both are copied back.
          int length = requestPayload.NumPrompts;

          var requests = new KeyboardInteractiveRequest[length];
          for( int i = 0; i < length; i++ )
          {
            requests[i] = new KeyboardInteractiveRequest(
              requestPayload.Prompts[i],
              requestPayload.Echoes[i],
              responsePayload.Responses[i] );
          }

          keyBoardInteractiveAuthenticationHandler(
            _userName,
            requestPayload.Name,
            requestPayload.Instruction,
            requestPayload.LanguageTag,
            requests );

          // Answers set on the request objects reach the protocol only through this copy back into
          // responsePayload.
          for( int i = 0; i < length; i++ )
          {
            responsePayload.Responses[i] = requests[i].Response;
          }
        };
        }

        authenticationProtocol.Authenticate( serviceName, userName, null, keyboardHandler );

        authenticated = true;
      }
      catch( SSHDisconnectedException )
      {
        this.Disconnect( true, ( int )SSHDisconnectReason.ConnectionLost, "During a call to Authenticate(), the remore host closed the connection.", "en" );
        throw;
      }
      catch( SSHTimeoutException )
      {
        this.Disconnect( true, ( int )SSHDisconnectReason.ConnectionLost, "During a call to Authenticate(), a timeout occurred.", "en" );
        throw;
      }
      finally
      {
        this.OnAuthenticateEnded( authenticated );
      }
    }

    /// <summary>
    /// Overload with no credential argument; only the service and user name reach the protocol.
    /// </summary>
    public virtual void Authenticate( string serviceName, string userName )
    {
      SSHProtocolManager protocolManager = this.ProtocolManager;
      var transportProtocol = protocolManager.GetProtocol<ISSHTransportLayerProtocol>( true );

      bool authenticated = false;

      this.OnAuthenticateStarting();
      try
      {
        var authenticationProtocol = protocolManager.LayerProtocol<SSHAuthenticationProtocol>( transportProtocol, true );

        authenticationProtocol.Authenticate( serviceName, userName );

        authenticated = true;
      }
      catch( SSHDisconnectedException )
      {
        this.Disconnect( true, ( int )SSHDisconnectReason.ConnectionLost, "During a call to Authenticate(), the remore host closed the connection.", "en" );
        throw;
      }
      catch( SSHTimeoutException )
      {
        this.Disconnect( true, ( int )SSHDisconnectReason.ConnectionLost, "During a call to Authenticate(), a timeout occurred.", "en" );
        throw;
      }
      finally
      {
        this.OnAuthenticateEnded( authenticated );
      }

      return;
    }

    /// <summary>
    /// Runs on whatever thread raises PacketStreamEnded; the disconnect is queued to the thread
    /// pool instead of running inline and is reported as a remote ConnectionLost with an empty
    /// language tag.
    /// </summary>
    private void OnPacketIOManagerPacketStreamEnded()
    {
      var disconnectedArgs = new DisconnectedEventArgs( true, SSHDisconnectReason.ConnectionLost, "I/O connection closed by remote host", string.Empty );
      ThreadPool.QueueUserWorkItem( OnDisconnectedThread, disconnectedArgs );
    }

    /// <summary>
    /// Handler for the transport protocol's Disconnected event; it casts the int reason to
    /// SSHDisconnectReason and queues the same work as a stream end.
    /// </summary>
    protected virtual void OnDisconnected( bool remote, int reasonCode, string description, string languageTag )
    {
      var disconnectedArgs = new DisconnectedEventArgs( remote, ( SSHDisconnectReason )reasonCode, description, languageTag );

      ThreadPool.QueueUserWorkItem( OnDisconnectedThread, disconnectedArgs );
    }

    /// <summary>
    /// Raises Disconnected only when Disconnect returned true, so a disconnect already under way or
    /// done does not raise it again. Every exception, including one from a handler, is caught so
    /// none escapes to the thread pool, where an unhandled exception would end the process.
    /// </summary>
    private void OnDisconnectedThread( object state )
    {
      try
      {
        var disconnectedArgs = ( DisconnectedEventArgs )state;
        bool remoteDisconnection = disconnectedArgs.RemoteDisconnection;
        int reasonCode = ( int )disconnectedArgs.DisconnectReason;
        string description = disconnectedArgs.Description;
        string languageTag = disconnectedArgs.LanguageTag;

        if( this.Disconnect( remoteDisconnection, reasonCode, description, languageTag )
            && this.Disconnected != null )
        {
          this.Disconnected( remoteDisconnection, reasonCode, description, languageTag );
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// Override point for supplying another protocol manager; the default returns the one held by
    /// the base class.
    /// </summary>
    protected virtual SSHProtocolManager OnCreatingProtocolLayers()
    {
      return this.ProtocolManagerInternal;
    }

    protected virtual void OnProtocolLayersCreated( SSHProtocolManager protocolManager )
    {
      protocolManager.GetProtocol<SSHTransportLayerProtocol>( true ).Disconnected += this.OnDisconnected;
    }
  }
}
