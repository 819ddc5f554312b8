using System.IO;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// Base of every structure read from or written to the wire. The public members run the
    /// protected Do* hooks: DoWrite returns the bytes it wrote, DoRead adds the bytes it read to
    /// count.
    /// </summary>
    public abstract class SSHPayload
    {
        public int GetCurrentSize()
        {
            return this.DoGetCurrentSize();
        }

        public void ReadPayload( Stream stream, ref int count )
        {
            this.DoRead( stream, ref count );
        }

        public void ReadPayload( byte[] data )
        {
            int count = 0;

            this.DoRead( new MemoryStream( data, false ), ref count );
        }

        public int WritePayload( Stream stream )
        {
            return this.DoWrite( stream );
        }

        protected virtual int DoGetCurrentSize()
        {
            return 0;
        }

        protected abstract void DoRead( Stream stream, ref int count );

        protected abstract int DoWrite( Stream stream );
    }
}
