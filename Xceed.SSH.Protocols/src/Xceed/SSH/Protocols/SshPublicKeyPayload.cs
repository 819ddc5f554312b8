using System.IO;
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
}
