/*
 * Exposes the keyed hash behind a data integrity algorithm.
 */
using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    public interface ISSHDataIntegrityAlgorithm
    {
        KeyedHashAlgorithm DataIntegrityAlgorithm
        {
            get;
        }
    }
}
