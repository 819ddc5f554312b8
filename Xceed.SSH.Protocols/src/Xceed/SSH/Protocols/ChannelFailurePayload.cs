/*
 * SSH_MSG_CHANNEL_FAILURE, code 100; it adds no fields to ChannelPayload.
 */
namespace Xceed.SSH.Protocols
{
    public class ChannelFailurePayload : ChannelPayload
    {
        public const byte PacketType = 100;

        public override byte ID
        {
            get { return PacketType; }
        }
    }
}
