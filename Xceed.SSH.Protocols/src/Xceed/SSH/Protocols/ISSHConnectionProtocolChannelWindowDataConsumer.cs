namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// A payload whose data counts against a channel window, and that can be sent in slices.
    /// </summary>
    public interface ISSHConnectionProtocolChannelWindowDataConsumer
    {
        int ComputeWindowDataConsumption();

        /// <summary>
        /// The bytes of a packet besides its window data.
        /// </summary>
        int GetPacketOverhead();

        /// <summary>
        /// Selects the slice of the data to send; a negative count selects all of it.
        /// </summary>
        void SetDataWindow( int offset, int count );
    }
}
