/*
 * Send-only message 50. It writes the user name as UTF-8, the service and method names as ASCII,
 * then MethodData as is.
 */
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
        /// <summary>
        /// Starts empty, so a method with no fields adds nothing. It must not be null, because
        /// DoWrite reads its Length.
        /// </summary>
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

            // Raw bytes with no length prefix, since they already hold the method's own encoded
            // fields.
            stream.Write( this.MethodData, 0, this.MethodData.Length );

            return count + this.MethodData.Length;
        }
    }
}
