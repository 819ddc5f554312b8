namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// Makes the public key algorithms by name, in the order of preference.
    /// </summary>
    public class SSHPublicKeyAlgorithmFactory
    {
        public static readonly string[] Names = new string[] { "ssh-rsa", "ssh-dss" };

        public ISSHPublicKeyAlgorithm Create( string name )
        {
            switch( name )
            {
                case "ssh-rsa":
                    return new SSHPublicKeyAlgorithm( name, () => new SshRsaPublicKeyPayload() );
                case "ssh-dss":
                    return new SSHPublicKeyAlgorithm( name, () => new SshDssPublicKeyPayload() );
                default:
                    return null;
            }
        }
    }
}
