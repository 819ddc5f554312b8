namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// A channel message with no field besides the recipient channel: SSH_MSG_CHANNEL_EOF, and
    /// with other packet types CLOSE, SUCCESS and FAILURE.
    /// </summary>
    public class ChannelEofPayload : ChannelPayload
    {
        public const byte PacketType = 96;

        public override byte ID
        {
            get { return PacketType; }
        }
    }
}
