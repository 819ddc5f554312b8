/*
 * Holds an ssh-rsa public key's exponent and modulus, read and written after the algorithm name,
 * and verifies SHA-1 PKCS#1 v1.5 signatures with them. The private key builds its signing
 * parameters from GetParameters.
 */
using System;
using System.IO;
using System.Numerics;
using System.Security.Cryptography;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class SshRsaPublicKeyPayload : SshPublicKeyPayload
    {
        public BigInteger Exponent;
        public BigInteger Modulus;

        public override string AlgorithmName
        {
            get { return "ssh-rsa"; }
        }

        public RSAParameters GetParameters()
        {
            RSAParameters parameters = new RSAParameters();
            parameters.Exponent = SSHMPInt.ToUnsigned( this.Exponent );
            parameters.Modulus = SSHMPInt.ToUnsigned( this.Modulus );

            return parameters;
        }

        /// <summary>
        /// RSASSA-PKCS1-v1_5 with SHA-1 (RFC 4253 section 6.6).
        /// </summary>
        public override bool VerifySignature( byte[] data, byte[] signature )
        {
            using( RSA rsa = RSA.Create( this.GetParameters() ) )
            {
                // The key size in bytes: a 2048-bit key gives 256, so a 255-byte signature gets
                // one zero byte in front, and a longer one is passed on unchanged.
                int length = rsa.KeySize / 8;

                // A signature may come without its leading zero bytes.
                if( signature.Length < length )
                {
                    byte[] padded = new byte[ length ];
                    Buffer.BlockCopy( signature, 0, padded, length - signature.Length, signature.Length );
                    signature = padded;
                }

                return rsa.VerifyData( data, signature, HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1 );
            }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            // The exponent comes before the modulus on the wire, after the name that the base
            // checks.
            this.Exponent = SSHMPInt.Read( stream, ref count );
            this.Modulus = SSHMPInt.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return base.DoWrite( stream ) + SSHMPInt.Write( this.Exponent, stream ) + SSHMPInt.Write( this.Modulus, stream );
        }
    }
}
