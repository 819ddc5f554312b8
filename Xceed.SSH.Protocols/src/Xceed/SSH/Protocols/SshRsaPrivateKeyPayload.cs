/*
 * Holds the private half of an ssh-rsa key as d, p, q and iqmp, read in that order. It signs with
 * SHA-1 and PKCS#1 v1.5 by adding them to the matching public key's exponent and modulus.
 */
using System.IO;
using System.Numerics;
using System.Security.Cryptography;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class SshRsaPrivateKeyPayload : SshPrivateKeyPayload
    {
        public BigInteger PrivateExponent;
        public BigInteger P;
        public BigInteger Q;
        public BigInteger IQMP;

        public override byte[] Sign( SshPublicKeyPayload publicKey, byte[] data )
        {
            RSAParameters parameters = ( ( SshRsaPublicKeyPayload )publicKey ).GetParameters();
            int length = parameters.Modulus.Length;

            // D takes the modulus length, and the CRT values take half of it rounded up: a
            // 256-byte modulus gives 128 bytes, a 129-byte one gives 65.
            parameters.D = SshDssPublicKeyPayload.ToLength( this.PrivateExponent, length );
            parameters.P = SshDssPublicKeyPayload.ToLength( this.P, ( length + 1 ) / 2 );
            parameters.Q = SshDssPublicKeyPayload.ToLength( this.Q, ( length + 1 ) / 2 );
            // The blob has no CRT exponents, so they are derived as d mod (p-1) and d mod (q-1).
            parameters.DP = SshDssPublicKeyPayload.ToLength( this.PrivateExponent % ( this.P - 1 ), ( length + 1 ) / 2 );
            parameters.DQ = SshDssPublicKeyPayload.ToLength( this.PrivateExponent % ( this.Q - 1 ), ( length + 1 ) / 2 );
            // IQMP fills InverseQ, which RSAParameters defines as Q's inverse modulo P.
            parameters.InverseQ = SshDssPublicKeyPayload.ToLength( this.IQMP, ( length + 1 ) / 2 );

            using( RSA rsa = RSA.Create( parameters ) )
            {
                return rsa.SignData( data, HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1 );
            }
        }

        public override void Dispose()
        {
            this.PrivateExponent = this.P = this.Q = this.IQMP = BigInteger.Zero;
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.PrivateExponent = SSHMPInt.Read( stream, ref count );
            this.P = SSHMPInt.Read( stream, ref count );
            this.Q = SSHMPInt.Read( stream, ref count );
            this.IQMP = SSHMPInt.Read( stream, ref count );
        }
    }
}
