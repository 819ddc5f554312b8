namespace Xceed.SSH.Protocols
{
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
}
