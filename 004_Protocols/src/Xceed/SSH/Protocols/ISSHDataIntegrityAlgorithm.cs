using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    public interface ISSHDataIntegrityAlgorithm
    {
        string Name
        {
            get;
        }

        KeyedHashAlgorithm DataIntegrityAlgorithm
        {
            get;
        }
    }
}
