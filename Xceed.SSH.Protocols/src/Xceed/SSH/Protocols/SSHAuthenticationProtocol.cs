/*
 * Runs SSH user authentication one request at a time. Each public Authenticate overload builds the
 * method-specific bytes of a userauth request, then passes the request to the private loop. That
 * loop sends the request and reads replies until success returns or failure throws. Banners are
 * read and skipped, and keyboard-interactive info requests are answered through the caller's
 * handler. The constructor must run first, because it registers the reply payload types with the
 * connection manager's packet I/O manager so that incoming packets of those types can be received.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH user authentication (RFC 4252, 4256): none, password, publickey and
    /// keyboard-interactive. Each method throws an SSHException when the server refuses it.
    /// </summary>
    public class SSHAuthenticationProtocol : ISSHProtocol
    {
        /// <summary>
        /// Called for each info request. The response it fills is created from that request's
        /// prompt count.
        /// </summary>
        public delegate void KeyBoardInteractiveAuthenticationHandler( string userName, UserAuthenticationKeyboardInteractiveInfoRequestPayload requestPayload, UserAuthenticationKeyboardInteractiveInfoResponsePayload responsePayload );

        protected SSHConnectionManager ConnectionManagerInternal;
        protected object LowerProtocolInternal;

        public SSHAuthenticationProtocol( SSHConnectionManager connectionManager, object lowerProtocol )
        {
            this.ConnectionManagerInternal = connectionManager;
            this.LowerProtocolInternal = lowerProtocol;

            // Registers only the reply types this class waits for. The request and the info
            // response are only ever sent from here.
            SSHPacketIOManager packetIOManager = connectionManager.PacketIOManager;
            packetIOManager.AddPacketPayloadType<UserAuthenticationFailurePayload>( UserAuthenticationFailurePayload.PacketType );
            packetIOManager.AddPacketPayloadType<UserAuthenticationSuccessPayload>( UserAuthenticationSuccessPayload.PacketType );
            packetIOManager.AddPacketPayloadType<UserAuthenticationBannerPayload>( UserAuthenticationBannerPayload.PacketType );
            packetIOManager.AddPacketPayloadType<UserAuthenticationKeyboardInteractiveInfoRequestPayload>( UserAuthenticationKeyboardInteractiveInfoRequestPayload.PacketType );
        }

        public object LowerProtocol
        {
            get { return this.LowerProtocolInternal; }
        }

        public void OnDisconnecting()
        {
        }

        /// <summary>
        /// The "none" method carries no method data. A failure reply's list of methods that can
        /// continue ends up in the exception text.
        /// </summary>
        public void Authenticate( string serviceName, string userName )
        {
            this.Authenticate( this.CreateRequest( serviceName, userName, "none" ), null );
        }

        public void Authenticate( string serviceName, string userName, string password )
        {
            UserAuthenticationRequestPayload request = this.CreateRequest( serviceName, userName, "password" );
            MemoryStream data = new MemoryStream();

            // FALSE marks a plain password login rather than a password change.
            SSHBool.Write( false, data );
            SSHString.Write( password, Encoding.UTF8, data );
            request.MethodData = data.ToArray();

            this.Authenticate( request, null );
        }

        /// <summary>
        /// Signs session identifier and request with the user's key (RFC 4252 section 7).
        /// </summary>
        public void Authenticate( string serviceName, string userName, SSHPublicKeyAlgorithmFactory publicKeyAlgorithmFactory, ISSHPublicKeyAuthenticationData publicKeyAuthenticationData )
        {
            // A null algorithm or a missing private key stops here, before anything is sent.
            ISSHPublicKeyAlgorithm algorithm = publicKeyAlgorithmFactory.Create( publicKeyAuthenticationData.PublicKeyAlgorithmString );

            if( ( algorithm == null ) || ( publicKeyAuthenticationData.PrivateKeyPayload == null ) )
                throw new SSHPublicKeyAuthenticationDataException( "Keys of type '{0}' are not supported.", publicKeyAuthenticationData.PublicKeyAlgorithmString );

            UserAuthenticationRequestPayload request = this.CreateRequest( serviceName, userName, "publickey" );
            MemoryStream data = new MemoryStream();

            // TRUE means the request carries a signature, so the server verifies it instead of
            // only asking whether the key is acceptable.
            SSHBool.Write( true, data );
            SSHString.Write( algorithm.Name, Encoding.ASCII, data );
            SSHString.Write( publicKeyAuthenticationData.PublicKeyPayload.GetBytes(), data );
            request.MethodData = data.ToArray();

            // The signed data is the session identifier as an SSH string, followed by the encoded
            // request holding the flag, algorithm name and key but no signature yet. That is why
            // MethodData is set once before GetBytes.
            MemoryStream signed = new MemoryStream();
            SSHString.Write( this.ConnectionManagerInternal.SessionIdentifier, signed );
            signed.Write( request.GetBytes() );

            // Appending to the same stream yields flag, name, key and then signature. MethodData
            // is then replaced with this longer array.
            SSHString.Write( algorithm.CreateSignature( publicKeyAuthenticationData.PublicKeyPayload, publicKeyAuthenticationData.PrivateKeyPayload, signed.ToArray() ), data );
            request.MethodData = data.ToArray();

            this.Authenticate( request, null );
        }

        /// <summary>
        /// The handler answers each INFO_REQUEST, also one without prompts.
        /// </summary>
        public void Authenticate( string serviceName, string userName, string submethods, KeyBoardInteractiveAuthenticationHandler handler )
        {
            UserAuthenticationRequestPayload request = this.CreateRequest( serviceName, userName, "keyboard-interactive" );
            MemoryStream data = new MemoryStream();

            // An empty language tag comes first, then the submethods hint.
            SSHString.Write( string.Empty, Encoding.ASCII, data );
            SSHString.Write( submethods, Encoding.UTF8, data );
            request.MethodData = data.ToArray();

            this.Authenticate( request, handler );
        }

        private UserAuthenticationRequestPayload CreateRequest( string serviceName, string userName, string methodName )
        {
            UserAuthenticationRequestPayload request = new UserAuthenticationRequestPayload();
            request.UserName = userName;
            request.ServiceName = serviceName;
            request.MethodName = methodName;

            return request;
        }

        private void Authenticate( UserAuthenticationRequestPayload request, KeyBoardInteractiveAuthenticationHandler handler )
        {
            SSHPacketIOManager packetIOManager = this.ConnectionManagerInternal.PacketIOManager;

            packetIOManager.SendPayload( request );

            // Loops because banners and info requests can arrive any number of times before the
            // final answer. Only success returns, and only failure throws.
            while( true )
            {
                // No filter is passed, so the next payload of any of the four listed types is
                // taken.
                SSHPacketPayload reply = packetIOManager.ReceivePayload( null,
                  typeof( UserAuthenticationSuccessPayload ),
                  typeof( UserAuthenticationFailurePayload ),
                  typeof( UserAuthenticationBannerPayload ),
                  typeof( UserAuthenticationKeyboardInteractiveInfoRequestPayload ) );

                if( reply is UserAuthenticationSuccessPayload )
                    return;

                UserAuthenticationFailurePayload failure = reply as UserAuthenticationFailurePayload;

                // The failure's list of methods that can still succeed is put into the message,
                // for example "password,publickey".
                if( failure != null )
                    throw new SSHException( string.Format( "The server refused {0} authentication of user '{1}'. Methods that can continue: {2}.", request.MethodName, request.UserName, SSHNameList.ToString( failure.AuthenticationsThatCanContinue ) ) );

                // A banner matches none of the checks below and is simply dropped on the next pass
                // through the loop.
                UserAuthenticationKeyboardInteractiveInfoRequestPayload infoRequest = reply as UserAuthenticationKeyboardInteractiveInfoRequestPayload;

                // Every info request is answered, including one with zero prompts, and the loop
                // then keeps waiting for the outcome.
                if( infoRequest != null )
                {
                    UserAuthenticationKeyboardInteractiveInfoResponsePayload response = new UserAuthenticationKeyboardInteractiveInfoResponsePayload( infoRequest.NumPrompts );

                    // Without a handler, the response is still sent as its constructor left it, so
                    // the exchange goes on.
                    if( handler != null )
                        handler( request.UserName, infoRequest, response );

                    packetIOManager.SendPayload( response );
                }
            }
        }
    }
}
