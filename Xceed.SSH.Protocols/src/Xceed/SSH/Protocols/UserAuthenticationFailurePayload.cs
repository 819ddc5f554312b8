/*
 * Receive-only message 51. It reads the list of methods that may continue, then the
 * partial-success flag; writing throws NotSupportedException.
 */
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_USERAUTH_FAILURE: the methods that can continue.
    /// </summary>
    public class UserAuthenticationFailurePayload : SSHPacketPayload
    {
        public const byte PacketType = 51;
        public string[] AuthenticationsThatCanContinue;
        /// <summary>
        /// True when the last request was accepted yet further methods are still needed.
        /// </summary>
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
            throw new System.NotSupportedException();
        }
    }
}
