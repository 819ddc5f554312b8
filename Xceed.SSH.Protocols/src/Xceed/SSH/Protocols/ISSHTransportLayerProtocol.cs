namespace Xceed.SSH.Protocols
{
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
