/*
 * Send-only message 61. It writes the count of Responses, then each response as a UTF-8 string;
 * reading throws NotSupportedException.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_USERAUTH_INFO_RESPONSE: one response per prompt of the request.
    /// </summary>
    public class UserAuthenticationKeyboardInteractiveInfoResponsePayload : SSHPacketPayload
    {
        public const byte PacketType = 61;
        public string[] Responses;

        /// <summary>
        /// numResponses fixes the array length, and thus the count sent. It should equal the
        /// request's NumPrompts, one answer per prompt.
        /// </summary>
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
                count += SSHString.Write( response, Encoding.UTF8, stream );

            // The total bytes written, count prefix included.
            return count;
        }
    }
}
