/*
 * Reads and writes single raw bytes and fixed-length byte runs, adding each read's length to the
 * caller's running count.
 */
using System.IO;

namespace Xceed.SSH.Core
{
    public class SSHByte
    {
        public static byte Read( Stream stream, ref int count )
        {
            return SSHByte.ReadBytes( stream, 1, ref count )[ 0 ];
        }

        public static int Write( byte value, Stream stream )
        {
            stream.WriteByte( value );

            return 1;
        }

        /// <summary>
        /// Reads exactly length bytes.
        /// </summary>
        public static byte[] ReadBytes( Stream stream, int length, ref int count )
        {
            byte[] buffer = new byte[ length ];
            // ReadExactly throws EndOfStreamException when the stream ends first, so count grows
            // only after a full read.
            stream.ReadExactly( buffer, 0, length );
            count += length;

            return buffer;
        }
    }
}
