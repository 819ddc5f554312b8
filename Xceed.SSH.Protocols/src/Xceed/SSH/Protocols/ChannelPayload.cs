/*
 * Base for the channel messages: it reads, writes and sizes the recipient channel number. Derived
 * payloads call the base first, so the number comes before their own fields on the wire.
 */
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// Base of the SSH_MSG_CHANNEL_* messages sent to a recipient channel.
    /// </summary>
    public abstract class ChannelPayload : SSHPacketPayload
    {
        public int RecipientChannel;

        protected override int DoGetCurrentSize()
        {
            // Adds the size of the uint32 channel number to the base size.
            return base.DoGetCurrentSize() + SSHUInt32.Size;
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.RecipientChannel = SSHUInt32.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHUInt32.Write( this.RecipientChannel, stream );
        }
    }
}
