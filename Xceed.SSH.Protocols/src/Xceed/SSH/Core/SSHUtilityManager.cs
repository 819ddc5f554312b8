/*
 * Hands out one static zero-length byte array, the same instance on every call.
 */
namespace Xceed.SSH.Core
{
    public class SSHUtilityManager : ISSHUtilityManager
    {
        private static readonly byte[] s_emptyBuffer = new byte[ 0 ];

        public byte[] EmptyBuffer
        {
            get
            {
                return s_emptyBuffer;
            }
        }
    }
}
