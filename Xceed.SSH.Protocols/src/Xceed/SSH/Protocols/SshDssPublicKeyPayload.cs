/*
 * Holds an ssh-dss public key's P, Q, G and Y, and reads and writes them after the algorithm name.
 * It turns them into DSAParameters for verifying or, with a private X, for signing. ToLength pads
 * integers to the fixed widths those parameters need, and the RSA private key reuses it.
 */
using System;
using System.IO;
using System.Numerics;
using System.Security.Cryptography;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class SshDssPublicKeyPayload : SshPublicKeyPayload
    {
        public BigInteger P;
        public BigInteger Q;
        public BigInteger G;
        public BigInteger Y;

        public override string AlgorithmName
        {
            get { return "ssh-dss"; }
        }

        public DSAParameters GetParameters()
        {
            DSAParameters parameters = new DSAParameters();
            parameters.P = SSHMPInt.ToUnsigned( this.P );
            parameters.Q = SSHMPInt.ToUnsigned( this.Q );
            // G and Y are padded to P's length because the DSA import wants them as long as P.
            parameters.G = SshDssPublicKeyPayload.ToLength( this.G, parameters.P.Length );
            parameters.Y = SshDssPublicKeyPayload.ToLength( this.Y, parameters.P.Length );

            return parameters;
        }

        /// <summary>
        /// DSA with SHA-1; the signature is r and s, 20 bytes each (RFC 4253 section 6.6).
        /// </summary>
        public override bool VerifySignature( byte[] data, byte[] signature )
        {
            using( DSA dsa = DSA.Create( this.GetParameters() ) )
            {
                return dsa.VerifyData( data, signature, HashAlgorithmName.SHA1 );
            }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            // The base reads the algorithm name and throws when it is not ssh-dss, before any
            // integer is read.
            base.DoRead( stream, ref count );
            this.P = SSHMPInt.Read( stream, ref count );
            this.Q = SSHMPInt.Read( stream, ref count );
            this.G = SSHMPInt.Read( stream, ref count );
            this.Y = SSHMPInt.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return base.DoWrite( stream ) + SSHMPInt.Write( this.P, stream ) + SSHMPInt.Write( this.Q, stream )
              + SSHMPInt.Write( this.G, stream ) + SSHMPInt.Write( this.Y, stream );
        }

        /// <summary>
        /// The unsigned bytes, left-padded with zeros to length.
        /// </summary>
        public static byte[] ToLength( BigInteger value, int length )
        {
            byte[] bytes = SSHMPInt.ToUnsigned( value );
            // Never truncates: if ToUnsigned yields 2 bytes and length is 4, two zeros come first;
            // if it yields 5, all 5 are kept.
            byte[] padded = new byte[ Math.Max( length, bytes.Length ) ];
            Buffer.BlockCopy( bytes, 0, padded, padded.Length - bytes.Length, bytes.Length );

            return padded;
        }
    }
}
