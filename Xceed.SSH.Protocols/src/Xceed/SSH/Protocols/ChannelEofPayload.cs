namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_CHANNEL_EOF: no field besides the recipient channel.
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
