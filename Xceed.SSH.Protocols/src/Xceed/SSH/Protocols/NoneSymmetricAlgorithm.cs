/*
 * A SymmetricAlgorithm for the "none" cipher. The encryptor and the decryptor are both the same
 * kind of transform, which copies bytes one for one and ignores any key or IV. Generating a key or
 * IV produces empty arrays, and key and block sizes are zero.
 */
using System;
using System.Security.Cryptography;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// The "none" cipher: no key, no IV, and transforms that copy their input.
    /// </summary>
    public class NoneSymmetricAlgorithm : SymmetricAlgorithm
    {
        private class CopyTransform : ICryptoTransform
        {
            public bool CanReuseTransform { get { return true; } }
            public bool CanTransformMultipleBlocks { get { return true; } }
            /// <summary>
            /// A block size of one lets callers pass any byte count without aligning it.
            /// </summary>
            public int InputBlockSize { get { return 1; } }
            public int OutputBlockSize { get { return 1; } }

            public int TransformBlock( byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset )
            {
                Buffer.BlockCopy( inputBuffer, inputOffset, outputBuffer, outputOffset, inputCount );

                // Output length always equals input length, because no bytes are held back for a
                // later call.
                return inputCount;
            }

            public byte[] TransformFinalBlock( byte[] inputBuffer, int inputOffset, int inputCount )
            {
                // Returns a new array holding just the requested range, so the caller's buffer is
                // never handed back.
                return inputBuffer.AsSpan( inputOffset, inputCount ).ToArray();
            }

            public void Dispose()
            {
            }
        }

        public NoneSymmetricAlgorithm()
        {
            // Sets the backing fields directly, which bypasses the legal-size checks that the
            // public KeySize and BlockSize setters make.
            this.KeySizeValue = 0;
            this.BlockSizeValue = 0;
        }

        public override ICryptoTransform CreateDecryptor( byte[] rgbKey, byte[] rgbIV )
        {
            return new CopyTransform();
        }

        public override ICryptoTransform CreateEncryptor( byte[] rgbKey, byte[] rgbIV )
        {
            return new CopyTransform();
        }

        public override void GenerateIV()
        {
            this.IVValue = new byte[ 0 ];
        }

        public override void GenerateKey()
        {
            this.KeyValue = new byte[ 0 ];
        }
    }
}
