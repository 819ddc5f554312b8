using System.IO;
using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    public interface ISSHKeyExchangeAlgorithm
    {
        string Name
        {
            get;
        }
    }

    /// <summary>
    /// A host or user key algorithm: verifies and makes signature blobs.
    /// </summary>
    public interface ISSHPublicKeyAlgorithm
    {
        string Name
        {
            get;
        }

        bool VerifySignature( byte[] publicKey, byte[] data, byte[] signature );

        byte[] CreateSignature( SshPublicKeyPayload publicKey, SshPrivateKeyPayload privateKey, byte[] data );
    }

    public interface ISSHEncryptionAlgorithm
    {
        string Name
        {
            get;
        }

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

    public interface ISSHEncryptionAlgorithmFactory
    {
        ISSHEncryptionAlgorithm Create( string name );
    }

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

    public interface ISSHCompressionAlgorithm
    {
        string Name
        {
            get;
        }
    }

    /// <summary>
    /// A user key for public key authentication.
    /// </summary>
    public interface ISSHPublicKeyAuthenticationData
    {
        string PublicKeyAlgorithmString
        {
            get;
        }

        SshPublicKeyPayload PublicKeyPayload
        {
            get;
        }

        SshPrivateKeyPayload PrivateKeyPayload
        {
            get;
        }
    }

    public interface ISSHPublicKeyAuthenticationDataSource
    {
        void Read( Stream stream, string passphrase );
    }

    /// <summary>
    /// The transport layer as the other layers see it.
    /// </summary>
    public interface ISSHTransportLayerProtocol
    {
        SSHPublicKeyAlgorithmFactory PublicKeyAlgorithmFactory
        {
            get;
        }
    }
}
