using System;
using System.Collections.Generic;
using System.IO;
using System.Numerics;
using System.Text;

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

    public class SSHUInt64
    {
        public static long Read( Stream stream, ref int count )
        {
            long high = ( uint )SSHUInt32.Read( stream, ref count );

            return ( high << 32 ) | ( uint )SSHUInt32.Read( stream, ref count );
        }

        public static int Write( long value, Stream stream )
        {
            return SSHUInt32.Write( ( int )( value >> 32 ), stream ) + SSHUInt32.Write( ( int )value, stream );
        }
    }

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
            if( length < 0 )
                throw new InvalidDataException( "Negative data length " + length );

            byte[] buffer = new byte[ length ];
            stream.ReadExactly( buffer, 0, length );
            count += length;

            return buffer;
        }
    }

    public class SSHBool
    {
        public bool Value;

        public static bool Read( Stream stream, ref int count )
        {
            return ( SSHByte.Read( stream, ref count ) != 0 );
        }

        public static int Write( bool value, Stream stream )
        {
            return SSHByte.Write( ( byte )( value ? 1 : 0 ), stream );
        }
    }

    public class SSHString
    {
        public static int GetSize( byte[] value )
        {
            return SSHUInt32.Size + ( ( value == null ) ? 0 : value.Length );
        }

        public static int GetSize( byte[] value, int count )
        {
            return SSHUInt32.Size + count;
        }

        public static int GetSize( string value, Encoding encoding )
        {
            return SSHUInt32.Size + ( ( value == null ) ? 0 : encoding.GetByteCount( value ) );
        }

        public static void Read( Stream stream, ref byte[] value, ref int count )
        {
            int length = SSHUInt32.Read( stream, ref count );
            value = SSHByte.ReadBytes( stream, length, ref count );
        }

        public static string Read( Stream stream, Encoding encoding, ref int count )
        {
            byte[] value = null;
            SSHString.Read( stream, ref value, ref count );

            return encoding.GetString( value );
        }

        /// <summary>
        /// Returns false, with value null, when the data ends inside the string's bytes; the
        /// length itself must be there.
        /// </summary>
        public static bool TryRead( Stream stream, Encoding encoding, out string value, ref int count )
        {
            value = null;
            int length = SSHUInt32.Read( stream, ref count );
            byte[] buffer = new byte[ Math.Max( length, 0 ) ];
            int read = stream.ReadAtLeast( buffer, buffer.Length, false );
            count += read;

            if( ( length < 0 ) || ( read < length ) )
                return false;

            value = encoding.GetString( buffer );

            return true;
        }

        public static int Write( byte[] value, Stream stream )
        {
            return SSHString.Write( value, 0, ( value == null ) ? 0 : value.Length, stream );
        }

        public static int Write( byte[] value, int offset, int count, Stream stream )
        {
            SSHUInt32.Write( count, stream );
            if( count > 0 )
                stream.Write( value, offset, count );

            return SSHUInt32.Size + count;
        }

        public static void Write( byte[] value, int offset, int count, Stream stream, ref int total )
        {
            total += SSHString.Write( value, offset, count, stream );
        }

        public static int Write( string value, Encoding encoding, Stream stream )
        {
            return SSHString.Write( ( value == null ) ? null : encoding.GetBytes( value ), stream );
        }
    }

    /// <summary>
    /// A comma-separated list of names, sent as an ASCII string.
    /// </summary>
    public class SSHNameList
    {
        public static string ToString( IEnumerable<string> list )
        {
            return string.Join( ",", list );
        }

        public static string[] Read( Stream stream, ref int count )
        {
            string value = SSHString.Read( stream, Encoding.ASCII, ref count );

            return ( value.Length == 0 ) ? new string[ 0 ] : value.Split( ',' );
        }

        public static int Write( IEnumerable<string> list, Stream stream )
        {
            return SSHString.Write( SSHNameList.ToString( list ), Encoding.ASCII, stream );
        }
    }

    /// <summary>
    /// A multiple precision integer in two's complement, most significant byte first.
    /// </summary>
    public class SSHMPInt
    {
        public static BigInteger Read( Stream stream, ref int count )
        {
            byte[] value = null;
            SSHString.Read( stream, ref value, ref count );

            return new BigInteger( value, false, true );
        }

        public static int Write( BigInteger value, Stream stream )
        {
            return SSHString.Write( value.IsZero ? null : value.ToByteArray( false, true ), stream );
        }

        /// <summary>
        /// The magnitude as unsigned bytes, most significant first, as the crypto classes take it.
        /// </summary>
        public static byte[] ToUnsigned( BigInteger value )
        {
            return value.ToByteArray( true, true );
        }
    }
}
