/*
 * Supplies the HMAC-SHA1 keyed hash for the hmac-sha1 MAC. Callers get one shared instance through
 * the property, and Dispose releases it.
 */
using System;
using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// hmac-sha1 (RFC 4253 section 6.4): 20-byte key and digest.
    /// </summary>
    public class HMacSha1DataIntegrityAlgorithm : ISSHDataIntegrityAlgorithm, IDisposable
    {
        public const string AlgorithmName = "hmac-sha1";

        /// <summary>
        /// Created once for the life of this object; the property always returns this same
        /// instance.
        /// </summary>
        private readonly KeyedHashAlgorithm m_algorithm = new HMACSHA1();

        public KeyedHashAlgorithm DataIntegrityAlgorithm
        {
            get { return m_algorithm; }
        }

        public void Dispose()
        {
            m_algorithm.Dispose();
        }
    }
}
