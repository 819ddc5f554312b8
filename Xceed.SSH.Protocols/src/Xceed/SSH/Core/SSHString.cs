/*
 * Reads, writes and sizes the SSH string type: a uint32 byte length followed by that many bytes.
 * The string overloads convert text with the caller's Encoding and then use the byte overloads.
 * Each Read adds the consumed bytes to count, and each Write returns the bytes it wrote.
 */
using System;
using System.IO;
using System.Text;

namespace Xceed.SSH.Core
{
    public class SSHString
    {
        /// <summary>
        /// A null array counts as empty, so the size is just the 4 length bytes.
        /// </summary>
        public static int GetSize( byte[] value )
        {
            return SSHUInt32.Size + ( ( value == null ) ? 0 : value.Length );
        }

        /// <summary>
        /// Only count matters here, and value is never looked at; this matches writing a window of
        /// count bytes.
        /// </summary>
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
            // A length with the top bit set reads back as negative, so the buffer is clamped to
            // zero bytes and the method then returns false.
            byte[] buffer = new byte[ Math.Max( length, 0 ) ];
            int read = stream.ReadAtLeast( buffer, buffer.Length, false );
            // Count grows by whatever was really read, even on failure: with a length of 10 and 3
            // bytes left, count rises by 4 + 3 and the result is false.
            count += read;

            if( ( length < 0 ) || ( read < length ) )
                return false;

            value = encoding.GetString( buffer );

            return true;
        }

        public static int Write( byte[] value, Stream stream )
        {
            // A null array is written as length 0 with no bytes after it.
            return SSHString.Write( value, 0, ( value == null ) ? 0 : value.Length, stream );
        }

        public static int Write( byte[] value, int offset, int count, Stream stream )
        {
            SSHUInt32.Write( count, stream );
            // Skipping the body when count is 0 keeps a null array from reaching stream.Write.
            if( count > 0 )
                stream.Write( value, offset, count );

            // For example, "ab" in ASCII is written as 00 00 00 02 61 62, and the method returns
            // 6.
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
}
