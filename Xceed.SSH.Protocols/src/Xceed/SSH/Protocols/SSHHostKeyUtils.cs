using System.Numerics;

namespace Xceed.SSH.Protocols
{
    public class SSHHostKeyUtils
    {
        /// <summary>
        /// The size in bits of a host key (the RSA modulus or the DSA prime); 0 without a key.
        /// </summary>
        public static int GetHostKeyLength( ISSHPublicKeyAlgorithm algorithm, byte[] hostKey )
        {
            SSHPublicKeyAlgorithm keyAlgorithm = algorithm as SSHPublicKeyAlgorithm;

            if( ( keyAlgorithm == null ) || ( hostKey == null ) )
                return 0;

            SshPublicKeyPayload key = keyAlgorithm.ReadPublicKey( hostKey );
            BigInteger modulus = ( key is SshRsaPublicKeyPayload ) ? ( ( SshRsaPublicKeyPayload )key ).Modulus : ( ( SshDssPublicKeyPayload )key ).P;

            return ( int )modulus.GetBitLength();
        }
    }
}
