/*
 * SSH_MSG_CHANNEL_CLOSE, code 97; it adds no fields to ChannelPayload.
 */
namespace Xceed.SSH.Protocols
{
    public class ChannelClosePayload : ChannelPayload
    {
        public const byte PacketType = 97;

        public override byte ID
        {
            get { return PacketType; }
        }
    }
}
