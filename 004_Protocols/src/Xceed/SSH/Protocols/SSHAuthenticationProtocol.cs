using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_USERAUTH_REQUEST (RFC 4252 section 5): the user, the service, the method and the
    /// method's fields, already serialized.
    /// </summary>
    public class UserAuthenticationRequestPayload : SSHPacketPayload
    {
        public const byte PacketType = 50;
        public string UserName;
        public string ServiceName;
        public string MethodName;
        public byte[] MethodData = new byte[ 0 ];

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            throw new System.NotSupportedException();
        }

        protected override int DoWrite( Stream stream )
        {
            int count = SSHString.Write( this.UserName, Encoding.UTF8, stream )
              + SSHString.Write( this.ServiceName, Encoding.ASCII, stream )
              + SSHString.Write( this.MethodName, Encoding.ASCII, stream );

            stream.Write( this.MethodData, 0, this.MethodData.Length );

            return count + this.MethodData.Length;
        }
    }

    /// <summary>
    /// SSH_MSG_USERAUTH_FAILURE: the methods that can continue.
    /// </summary>
    public class UserAuthenticationFailurePayload : SSHPacketPayload
    {
        public const byte PacketType = 51;
        public string[] AuthenticationsThatCanContinue;
        public bool PartialSuccess;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.AuthenticationsThatCanContinue = SSHNameList.Read( stream, ref count );
            this.PartialSuccess = SSHBool.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHNameList.Write( this.AuthenticationsThatCanContinue, stream ) + SSHBool.Write( this.PartialSuccess, stream );
        }
    }

    public class UserAuthenticationSuccessPayload : SSHPacketPayload
    {
        public const byte PacketType = 52;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
        }

        protected override int DoWrite( Stream stream )
        {
            return 0;
        }
    }

    public class UserAuthenticationBannerPayload : SSHPacketPayload
    {
        public const byte PacketType = 53;
        public string Message;
        public string LanguageTag;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.Message = SSHString.Read( stream, Encoding.UTF8, ref count );
            this.LanguageTag = SSHString.Read( stream, Encoding.ASCII, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHString.Write( this.Message, Encoding.UTF8, stream ) + SSHString.Write( this.LanguageTag, Encoding.ASCII, stream );
        }
    }

    /// <summary>
    /// SSH_MSG_USERAUTH_INFO_REQUEST (RFC 4256 section 3.2).
    /// </summary>
    public class UserAuthenticationKeyboardInteractiveInfoRequestPayload : SSHPacketPayload
    {
        public const byte PacketType = 60;
        public string Name;
        public string Instruction;
        public string LanguageTag;
        public int NumPrompts;
        public string[] Prompts;
        public bool[] Echoes;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.Name = SSHString.Read( stream, Encoding.UTF8, ref count );
            this.Instruction = SSHString.Read( stream, Encoding.UTF8, ref count );
            this.LanguageTag = SSHString.Read( stream, Encoding.ASCII, ref count );
            this.NumPrompts = SSHUInt32.Read( stream, ref count );
            this.Prompts = new string[ this.NumPrompts ];
            this.Echoes = new bool[ this.NumPrompts ];

            for( int i = 0; i < this.NumPrompts; i++ )
            {
                this.Prompts[ i ] = SSHString.Read( stream, Encoding.UTF8, ref count );
                this.Echoes[ i ] = SSHBool.Read( stream, ref count );
            }
        }

        protected override int DoWrite( Stream stream )
        {
            throw new System.NotSupportedException();
        }
    }

    /// <summary>
    /// SSH_MSG_USERAUTH_INFO_RESPONSE: one response per prompt of the request.
    /// </summary>
    public class UserAuthenticationKeyboardInteractiveInfoResponsePayload : SSHPacketPayload
    {
        public const byte PacketType = 61;
        public string[] Responses;

        public UserAuthenticationKeyboardInteractiveInfoResponsePayload( int numResponses )
        {
            this.Responses = new string[ numResponses ];
        }

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            throw new System.NotSupportedException();
        }

        protected override int DoWrite( Stream stream )
        {
            int count = SSHUInt32.Write( this.Responses.Length, stream );

            foreach( string response in this.Responses )
                count += SSHString.Write( response ?? string.Empty, Encoding.UTF8, stream );

            return count;
        }
    }

    /// <summary>
    /// SSH user authentication (RFC 4252, 4256): none, password, publickey and
    /// keyboard-interactive. Each method throws an SSHException when the server refuses it.
    /// </summary>
    public class SSHAuthenticationProtocol : ISSHProtocol
    {
        public delegate void KeyBoardInteractiveAuthenticationHandler( string userName, UserAuthenticationKeyboardInteractiveInfoRequestPayload requestPayload, UserAuthenticationKeyboardInteractiveInfoResponsePayload responsePayload );

        protected SSHConnectionManager ConnectionManagerInternal;
        protected object LowerProtocolInternal;

        public SSHAuthenticationProtocol( SSHConnectionManager connectionManager, object lowerProtocol )
        {
            this.ConnectionManagerInternal = connectionManager;
            this.LowerProtocolInternal = lowerProtocol;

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

        public void Authenticate( string serviceName, string userName )
        {
            this.Authenticate( this.CreateRequest( serviceName, userName, "none" ), null );
        }

        public void Authenticate( string serviceName, string userName, string password )
        {
            UserAuthenticationRequestPayload request = this.CreateRequest( serviceName, userName, "password" );
            MemoryStream data = new MemoryStream();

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
            ISSHPublicKeyAlgorithm algorithm = publicKeyAlgorithmFactory.Create( publicKeyAuthenticationData.PublicKeyAlgorithmString );

            if( ( algorithm == null ) || ( publicKeyAuthenticationData.PrivateKeyPayload == null ) )
                throw new SSHPublicKeyAuthenticationDataException( "Keys of type '{0}' are not supported.", publicKeyAuthenticationData.PublicKeyAlgorithmString );

            UserAuthenticationRequestPayload request = this.CreateRequest( serviceName, userName, "publickey" );
            MemoryStream data = new MemoryStream();

            SSHBool.Write( true, data );
            SSHString.Write( algorithm.Name, Encoding.ASCII, data );
            SSHString.Write( publicKeyAuthenticationData.PublicKeyPayload.GetBytes(), data );
            request.MethodData = data.ToArray();

            MemoryStream signed = new MemoryStream();
            SSHString.Write( this.ConnectionManagerInternal.SessionIdentifier, signed );
            signed.Write( request.GetBytes() );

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

            SSHString.Write( string.Empty, Encoding.ASCII, data );
            SSHString.Write( submethods ?? string.Empty, Encoding.UTF8, data );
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

            while( true )
            {
                SSHPacketPayload reply = packetIOManager.ReceivePayload( null,
                  typeof( UserAuthenticationSuccessPayload ),
                  typeof( UserAuthenticationFailurePayload ),
                  typeof( UserAuthenticationBannerPayload ),
                  typeof( UserAuthenticationKeyboardInteractiveInfoRequestPayload ) );

                if( reply is UserAuthenticationSuccessPayload )
                    return;

                UserAuthenticationFailurePayload failure = reply as UserAuthenticationFailurePayload;

                if( failure != null )
                    throw new SSHException( string.Format( "The server refused {0} authentication of user '{1}'. Methods that can continue: {2}.", request.MethodName, request.UserName, SSHNameList.ToString( failure.AuthenticationsThatCanContinue ) ) );

                UserAuthenticationKeyboardInteractiveInfoRequestPayload infoRequest = reply as UserAuthenticationKeyboardInteractiveInfoRequestPayload;

                if( infoRequest != null )
                {
                    UserAuthenticationKeyboardInteractiveInfoResponsePayload response = new UserAuthenticationKeyboardInteractiveInfoResponsePayload( infoRequest.NumPrompts );

                    if( handler != null )
                        handler( request.UserName, infoRequest, response );

                    packetIOManager.SendPayload( response );
                }
            }
        }
    }
}
