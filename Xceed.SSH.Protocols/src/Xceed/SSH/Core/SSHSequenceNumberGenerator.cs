using System.Threading;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// A packet sequence number (RFC 4253 section 6.4): uint32, wrapping after 2^32 packets.
    /// </summary>
    public class SSHSequenceNumberGenerator : ISSHSequenceNumberGenerator
    {
        private int m_sequenceNumber;

        public int PacketSequenceNumber
        {
            get
            {
                return Volatile.Read( ref m_sequenceNumber );
            }
        }

        public int Increment()
        {
            return Interlocked.Increment( ref m_sequenceNumber ) - 1;
        }
    }
}
