/*
 * Creates an encryption algorithm from its SSH name.
 */
namespace Xceed.SSH.Protocols
{
    public interface ISSHEncryptionAlgorithmFactory
    {
        ISSHEncryptionAlgorithm Create( string name );
    }
}
