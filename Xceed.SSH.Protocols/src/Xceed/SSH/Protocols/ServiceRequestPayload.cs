/*
 * Carries one service name, read and written as an ASCII SSH string. ServiceAcceptPayload reuses
 * this body and changes only the message ID.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_SERVICE_REQUEST and, with PacketType 6, SSH_MSG_SERVICE_ACCEPT.
    /// </summary>
    public class ServiceRequestPayload : SSHPacketPayload
    {
        public const byte PacketType = 5;
        public string ServiceName;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.ServiceName = SSHString.Read( stream, Encoding.ASCII, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            // Returns the byte count that SSHString.Write reports.
            return SSHString.Write( this.ServiceName, Encoding.ASCII, stream );
        }
    }
}
