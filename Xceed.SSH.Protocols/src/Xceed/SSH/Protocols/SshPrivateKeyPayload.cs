using System;
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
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
}
