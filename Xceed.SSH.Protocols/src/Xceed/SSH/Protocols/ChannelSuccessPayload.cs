/*
 * Channel success message (type 99). It carries only the recipient channel number it inherits.
 */
namespace Xceed.SSH.Protocols
{
    public class ChannelSuccessPayload : ChannelPayload
    {
        public const byte PacketType = 99;

        public override byte ID
        {
            get { return PacketType; }
        }
    }
}
