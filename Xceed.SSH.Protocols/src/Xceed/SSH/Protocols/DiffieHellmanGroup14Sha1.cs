using System.Numerics;
using System.Security.Cryptography;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// diffie-hellman-group14-sha1 (RFC 4253 section 8): the 2048-bit MODP group of RFC 3526
    /// with generator 2, and SHA-1 as the exchange hash.
    /// </summary>
    public class DiffieHellmanGroup14Sha1 : ISSHKeyExchangeAlgorithm
    {
        public const string AlgorithmName = "diffie-hellman-group14-sha1";

        public static readonly BigInteger Prime = BigInteger.Parse(
            "00FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DD" +
            "EF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7ED" +
            "EE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F" +
            "83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3B" +
            "E39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA0510" +
            "15728E5A8AACAA68FFFFFFFFFFFFFFFF", System.Globalization.NumberStyles.HexNumber );

        public static readonly BigInteger Generator = 2;

        private BigInteger m_x;

        /// <summary>
        /// Picks the secret x and returns e = g^x mod p.
        /// </summary>
        public BigInteger CreateClientValue()
        {
            byte[] random = RandomNumberGenerator.GetBytes( 32 );
            m_x = new BigInteger( random, true, true ) + 2;

            return BigInteger.ModPow( Generator, m_x, Prime );
        }

        /// <summary>
        /// The shared secret K = f^x mod p; f must lie in [2, p-2].
        /// </summary>
        public BigInteger ComputeSharedSecret( BigInteger serverValue )
        {
            if( ( serverValue < 2 ) || ( serverValue > Prime - 2 ) )
                throw new SSHKeyExchangeException( "The server's Diffie-Hellman value is out of range." );

            return BigInteger.ModPow( serverValue, m_x, Prime );
        }

        public HashAlgorithm CreateHash()
        {
            return SHA1.Create();
        }
    }
}
