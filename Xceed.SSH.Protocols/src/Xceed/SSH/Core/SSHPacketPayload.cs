using System.IO;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// One SSH message: its ID byte followed by the body that DoWrite writes.
    /// </summary>
    public abstract class SSHPacketPayload : SSHPayload
    {
        public abstract byte ID
        {
            get;
        }

        /// <summary>
        /// Counts the ID byte; derived payloads add their fields.
        /// </summary>
        protected override int DoGetCurrentSize()
        {
            return 1;
        }

        public void Write( Stream stream, ref int count )
        {
            stream.WriteByte( this.ID );
            count += 1 + this.DoWrite( stream );
        }

        public byte[] GetBytes()
        {
            MemoryStream stream = new MemoryStream( this.GetCurrentSize() );
            int count = 0;

            this.Write( stream, ref count );

            return stream.ToArray();
        }
    }
}
