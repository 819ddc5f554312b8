using System;
using System.IO;
using System.Numerics;
using System.Security.Cryptography;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// A public key blob (RFC 4253 section 6.6): the algorithm name, then the key's integers.
    /// </summary>
    public abstract class SshPublicKeyPayload : SSHPayload
    {
        public abstract string AlgorithmName
        {
            get;
        }

        public byte[] GetBytes()
        {
            MemoryStream stream = new MemoryStream();
            this.WritePayload( stream );

            return stream.ToArray();
        }

        /// <summary>
        /// Checks a raw signature (without its algorithm name) of data.
        /// </summary>
        public abstract bool VerifySignature( byte[] data, byte[] signature );

        protected override void DoRead( Stream stream, ref int count )
        {
            string name = SSHString.Read( stream, Encoding.ASCII, ref count );

            if( name != this.AlgorithmName )
                throw new SSHPublicKeyAuthenticationDataException( "The key is '{0}', not '{1}'.", name, this.AlgorithmName );
        }

        protected override int DoWrite( Stream stream )
        {
            return SSHString.Write( this.AlgorithmName, Encoding.ASCII, stream );
        }
    }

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
            this.Exponent = SSHMPInt.Read( stream, ref count );
            this.Modulus = SSHMPInt.Read( stream, ref count );
        }

        protected override int DoWrite( Stream stream )
        {
            return base.DoWrite( stream ) + SSHMPInt.Write( this.Exponent, stream ) + SSHMPInt.Write( this.Modulus, stream );
        }
    }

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
            byte[] padded = new byte[ Math.Max( length, bytes.Length ) ];
            Buffer.BlockCopy( bytes, 0, padded, padded.Length - bytes.Length, bytes.Length );

            return padded;
        }
    }

    /// <summary>
    /// The private half of a user key, in the layout of a PuTTY private blob.
    /// </summary>
    public abstract class SshPrivateKeyPayload : SSHPayload, IDisposable
    {
        /// <summary>
        /// The raw signature (without its algorithm name) of data.
        /// </summary>
        public abstract byte[] Sign( SshPublicKeyPayload publicKey, byte[] data );

        public abstract void Dispose();

        protected override int DoWrite( Stream stream )
        {
            throw new NotSupportedException( "Private keys are not written." );
        }
    }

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

            parameters.D = SshDssPublicKeyPayload.ToLength( this.PrivateExponent, length );
            parameters.P = SshDssPublicKeyPayload.ToLength( this.P, ( length + 1 ) / 2 );
            parameters.Q = SshDssPublicKeyPayload.ToLength( this.Q, ( length + 1 ) / 2 );
            parameters.DP = SshDssPublicKeyPayload.ToLength( this.PrivateExponent % ( this.P - 1 ), ( length + 1 ) / 2 );
            parameters.DQ = SshDssPublicKeyPayload.ToLength( this.PrivateExponent % ( this.Q - 1 ), ( length + 1 ) / 2 );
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

    public class SshDssPrivateKeyPayload : SshPrivateKeyPayload
    {
        public BigInteger X;

        public override byte[] Sign( SshPublicKeyPayload publicKey, byte[] data )
        {
            DSAParameters parameters = ( ( SshDssPublicKeyPayload )publicKey ).GetParameters();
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
            SshPublicKeyPayload payload = m_createPublicKey();
            payload.ReadPayload( publicKey );

            return payload;
        }

        public bool VerifySignature( byte[] publicKey, byte[] data, byte[] signature )
        {
            int count = 0;
            MemoryStream stream = new MemoryStream( signature, false );
            byte[] rawSignature = null;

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
            BigInteger size = ( key is SshRsaPublicKeyPayload ) ? ( ( SshRsaPublicKeyPayload )key ).Modulus : ( ( SshDssPublicKeyPayload )key ).P;

            return ( int )size.GetBitLength();
        }
    }
}
