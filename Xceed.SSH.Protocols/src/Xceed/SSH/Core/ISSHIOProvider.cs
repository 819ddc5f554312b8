using System.IO;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// The byte transport under a connection manager.
    /// </summary>
    public interface ISSHIOProvider
    {
        void DoConnect( SSHConnectionManager connectionManager );

        void DoDisconnect();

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
