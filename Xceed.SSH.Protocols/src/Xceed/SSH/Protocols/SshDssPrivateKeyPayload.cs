/*
 * Holds the DSA private value X and signs with SHA-1 by joining X to the P, Q, G and Y of the
 * matching public key. Dispose replaces X with zero.
 */
using System.IO;
using System.Numerics;
using System.Security.Cryptography;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class SshDssPrivateKeyPayload : SshPrivateKeyPayload
    {
        public BigInteger X;

        public override byte[] Sign( SshPublicKeyPayload publicKey, byte[] data )
        {
            DSAParameters parameters = ( ( SshDssPublicKeyPayload )publicKey ).GetParameters();
            // X is padded to Q's length, as the DSA import expects.
            parameters.X = SshDssPublicKeyPayload.ToLength( this.X, parameters.Q.Length );

            using( DSA dsa = DSA.Create( parameters ) )
            {
                return dsa.SignData( data, HashAlgorithmName.SHA1 );
            }
        }

        public override void Dispose()
        {
            this.X = BigInteger.Zero;
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.X = SSHMPInt.Read( stream, ref count );
        }
    }
}
