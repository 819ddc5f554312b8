namespace Xceed.SSH.Core
{
    /// <summary>
    /// Reads a packet sequence number without advancing it.
    /// </summary>
    public interface ISSHSequenceNumberGenerator
    {
        int PacketSequenceNumber
        {
            get;
        }
    }
}
