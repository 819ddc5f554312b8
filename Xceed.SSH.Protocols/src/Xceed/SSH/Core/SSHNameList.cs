/*
 * Converts between lists of names and the SSH name-list wire form: the names joined by commas and
 * written as one ASCII string.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// A comma-separated list of names, sent as an ASCII string.
    /// </summary>
    public class SSHNameList
    {
        public static string ToString( IEnumerable<string> list )
        {
            // Names are joined as they are, with no escaping, so any name containing a comma reads
            // back as two names.
            return string.Join( ",", list );
        }

        public static string[] Read( Stream stream, ref int count )
        {
            string value = SSHString.Read( stream, Encoding.ASCII, ref count );

            // An empty string gives zero names; Split alone would return one empty entry.
            return ( value.Length == 0 ) ? new string[ 0 ] : value.Split( ',' );
        }

        public static int Write( IEnumerable<string> list, Stream stream )
        {
            return SSHString.Write( SSHNameList.ToString( list ), Encoding.ASCII, stream );
        }
    }
}
