using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    public class SSHEncryptionAlgorithm : ISSHEncryptionAlgorithm
    {
        private readonly string m_name;
        private readonly SymmetricAlgorithm m_algorithm;

        public SSHEncryptionAlgorithm( string name, SymmetricAlgorithm algorithm )
        {
            m_name = name;
            m_algorithm = algorithm;
        }

        public string Name
        {
            get { return m_name; }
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
