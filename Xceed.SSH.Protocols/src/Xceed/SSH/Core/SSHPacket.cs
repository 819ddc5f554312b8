namespace Xceed.SSH.Core
{
    /// <summary>
    /// The envelope that travels along the sender and receiver chains.
    /// </summary>
    public class SSHPacket
    {
        public SSHPacketPayload OpaquePayload;

        public SSHPacket( SSHPacketPayload payload )
        {
            this.OpaquePayload = payload;
        }
    }
}
