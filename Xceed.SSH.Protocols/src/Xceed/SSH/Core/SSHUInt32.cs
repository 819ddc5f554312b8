using System.IO;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// The SSH wire data types of RFC 4251 section 5. Every Read adds the bytes it consumed to
    /// count and throws EndOfStreamException when the data ends inside or before the value;
    /// every Write returns the bytes it wrote.
    /// </summary>
    public class SSHUInt32
    {
        public const int Size = 4;

        public static int Read( Stream stream, ref int count )
        {
            byte[] buffer = SSHByte.ReadBytes( stream, Size, ref count );

            return ( buffer[ 0 ] << 24 ) | ( buffer[ 1 ] << 16 ) | ( buffer[ 2 ] << 8 ) | buffer[ 3 ];
        }

        /// <summary>
        /// Returns false when the stream ends before the first byte of the value.
        /// </summary>
        public static bool TryRead( Stream stream, out int value, ref int count )
        {
            value = 0;
            int first = stream.ReadByte();

            if( first < 0 )
                return false;

            count++;
            byte[] buffer = SSHByte.ReadBytes( stream, Size - 1, ref count );
            value = ( first << 24 ) | ( buffer[ 0 ] << 16 ) | ( buffer[ 1 ] << 8 ) | buffer[ 2 ];

            return true;
        }

        public static int Write( int value, Stream stream )
        {
            stream.Write( new byte[] { ( byte )( value >> 24 ), ( byte )( value >> 16 ), ( byte )( value >> 8 ), ( byte )value }, 0, Size );

            return Size;
        }

        public static void Write( int value, Stream stream, ref int count )
        {
            count += Write( value, stream );
        }
    }
}
