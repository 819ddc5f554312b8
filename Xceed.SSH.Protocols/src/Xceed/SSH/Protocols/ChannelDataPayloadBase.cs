using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// Base of SSH_MSG_CHANNEL_DATA: the recipient channel here, the data string in the derived
    /// payload, whose data counts against the channel window.
    /// </summary>
    public abstract class ChannelDataPayloadBase : ChannelPayload, ISSHConnectionProtocolChannelWindowDataConsumer
    {
        public virtual int GetPacketOverhead()
        {
            // Packet length (4), padding length (1), message code (1), recipient channel (4),
            // data length (4)
            return 4 + 1 + 1 + SSHUInt32.Size + SSHUInt32.Size;
        }

        public abstract int ComputeWindowDataConsumption();

        public abstract void SetDataWindow( int offset, int count );
    }
}
