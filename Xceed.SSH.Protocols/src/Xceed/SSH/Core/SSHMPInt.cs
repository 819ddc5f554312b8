using System.IO;
using System.Numerics;

namespace Xceed.SSH.Core
{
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
