/*
 * Pairs an SSH host key algorithm name with a factory for its public key payload. VerifySignature
 * opens the signature blob, checks its leading name against this algorithm's, and hands the raw
 * signature to a key parsed from the host key blob. CreateSignature builds the same two-string
 * blob from a private key's signature.
 */
using System;
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// A public key algorithm, ssh-rsa or ssh-dss: signature blobs are the algorithm name and
    /// the raw signature, as SSH strings.
    /// </summary>
    public class SSHPublicKeyAlgorithm : ISSHPublicKeyAlgorithm
    {
        private readonly string m_name;
        private readonly Func<SshPublicKeyPayload> m_createPublicKey;

        public SSHPublicKeyAlgorithm( string name, Func<SshPublicKeyPayload> createPublicKey )
        {
            m_name = name;
            m_createPublicKey = createPublicKey;
        }

        public string Name
        {
            get { return m_name; }
        }

        public SshPublicKeyPayload ReadPublicKey( byte[] publicKey )
        {
            // The delegate builds a new payload on each call, so each blob is parsed into its own
            // object.
            SshPublicKeyPayload payload = m_createPublicKey();
            payload.ReadPayload( publicKey );

            return payload;
        }

        public bool VerifySignature( byte[] publicKey, byte[] data, byte[] signature )
        {
            int count = 0;
            MemoryStream stream = new MemoryStream( signature, false );
            byte[] rawSignature = null;

            // A blob named for another algorithm, for example ssh-dss checked by the ssh-rsa
            // algorithm, returns false before any key is parsed.
            if( SSHString.Read( stream, Encoding.ASCII, ref count ) != m_name )
                return false;

            SSHString.Read( stream, ref rawSignature, ref count );

            return this.ReadPublicKey( publicKey ).VerifySignature( data, rawSignature );
        }

        public byte[] CreateSignature( SshPublicKeyPayload publicKey, SshPrivateKeyPayload privateKey, byte[] data )
        {
            MemoryStream stream = new MemoryStream();
            SSHString.Write( m_name, Encoding.ASCII, stream );
            SSHString.Write( privateKey.Sign( publicKey, data ), stream );

            return stream.ToArray();
        }
    }
}
