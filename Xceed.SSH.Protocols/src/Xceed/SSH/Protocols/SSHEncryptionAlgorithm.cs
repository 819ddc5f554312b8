/*
 * Wraps a .NET symmetric cipher as an SSH encryption algorithm; IVSize is the cipher's block size
 * in bits, which the transport divides by 8 to size the IV.
 */
using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    public class SSHEncryptionAlgorithm : ISSHEncryptionAlgorithm
    {
        private readonly SymmetricAlgorithm m_algorithm;

        public SSHEncryptionAlgorithm( SymmetricAlgorithm algorithm )
        {
            m_algorithm = algorithm;
        }

        public SymmetricAlgorithm EncryptionAlgorithm
        {
            get { return m_algorithm; }
        }

        public int IVSize
        {
            get { return m_algorithm.BlockSize; }
        }
    }
}
