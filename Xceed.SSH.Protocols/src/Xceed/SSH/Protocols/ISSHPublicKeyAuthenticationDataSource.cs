/*
 * Loads authentication key data from a stream, using a passphrase.
 */
using System.IO;

namespace Xceed.SSH.Protocols
{
    public interface ISSHPublicKeyAuthenticationDataSource
    {
        void Read( Stream stream, string passphrase );
    }
}
