using System.IO;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// The stream pair that an SSHPacketIOManager reads and writes.
    /// </summary>
    public interface ISSHIOManager
    {
        void DoConnect();

        void DoDisconnect();

        /// <summary>
        /// Makes a read blocked on InputStream return.
        /// </summary>
        void ShutdownRead();

        Stream InputStream
        {
            get;
        }

        Stream OutputStream
        {
            get;
        }
    }
}
