/*
 * Reads and writes an SSH uint64 as two big-endian uint32 halves, high half first.
 */
using System.IO;

namespace Xceed.SSH.Core
{
    public class SSHUInt64
    {
        public static long Read( Stream stream, ref int count )
        {
            long high = ( uint )SSHUInt32.Read( stream, ref count );

            // The uint casts stop sign extension: a low half of 0xFFFFFFFF with a high half of 1
            // gives 0x1FFFFFFFF.
            return ( high << 32 ) | ( uint )SSHUInt32.Read( stream, ref count );
        }

        public static int Write( long value, Stream stream )
        {
            return SSHUInt32.Write( ( int )( value >> 32 ), stream ) + SSHUInt32.Write( ( int )value, stream );
        }
    }
}
