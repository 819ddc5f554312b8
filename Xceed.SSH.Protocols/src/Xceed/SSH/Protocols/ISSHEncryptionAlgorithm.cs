/*
 * Wraps a cipher as the .NET symmetric algorithm that does the work, together with its IV size in
 * bits.
 */
using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    public interface ISSHEncryptionAlgorithm
    {
        SymmetricAlgorithm EncryptionAlgorithm
        {
            get;
        }

        /// <summary>
        /// In bits.
        /// </summary>
        int IVSize
        {
            get;
        }
    }
}
