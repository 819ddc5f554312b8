/*
 * Maps SSH cipher names to ISSHEncryptionAlgorithm wrappers around .NET symmetric algorithms. It
 * returns null for any name it does not know.
 */
using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// Makes the ciphers by their SSH names: aes256-cbc, and none.
    /// </summary>
    public class DefaultSSHEncryptionAlgorithmFactory : ISSHEncryptionAlgorithmFactory
    {
        /// <summary>
        /// Lists only aes256-cbc. Create also accepts "none", but that name is not in this array.
        /// </summary>
        public static readonly string[] Names = new string[] { "aes256-cbc" };

        public ISSHEncryptionAlgorithm Create( string name )
        {
            switch( name )
            {
                case "aes256-cbc":
                    Aes aes = Aes.Create();
                    aes.KeySize = 256;
                    aes.Mode = CipherMode.CBC;
                    // No padding mode is set because SSH packets are already padded to whole
                    // cipher blocks, so the transform must add nothing.
                    aes.Padding = PaddingMode.None;
                    return new SSHEncryptionAlgorithm( aes );
                case "none":
                    return new SSHEncryptionAlgorithm( new NoneSymmetricAlgorithm() );
                default:
                    return null;
            }
        }
    }
}
