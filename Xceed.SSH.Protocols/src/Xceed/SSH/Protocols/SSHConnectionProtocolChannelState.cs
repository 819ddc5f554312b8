namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// Lifecycle of a channel; a channel only moves to lower values.
    /// </summary>
    public enum SSHConnectionProtocolChannelState
    {
        Disposed = 0,
        Closed = 1,
        EofTransmit = 2,
        EofReceive = 3,
        Opened = 4
    }
}
