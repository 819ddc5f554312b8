/*
 * SSH service-accept message: the request's body under message ID 6.
 */
namespace Xceed.SSH.Protocols
{
    public class ServiceAcceptPayload : ServiceRequestPayload
    {
        public new const byte PacketType = 6;

        public override byte ID
        {
            get { return PacketType; }
        }
    }
}
