/*
 * Encodes the SSH boolean as one byte: it writes 1 or 0 and reads any nonzero byte as true.
 */
using System.IO;

namespace Xceed.SSH.Core
{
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
}
