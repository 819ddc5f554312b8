namespace Xceed.SSH.Protocols
{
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
}
