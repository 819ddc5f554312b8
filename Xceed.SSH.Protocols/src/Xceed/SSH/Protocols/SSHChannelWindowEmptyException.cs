/*
 * Reports a channel that received more data than its window allowed, giving the bytes received and
 * the window left.
 */
using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class SSHChannelWindowEmptyException : SSHException
    {
        public SSHChannelWindowEmptyException( SSHConnectionProtocolChannel channel, int consumed, long window )
            : base( string.Format( "Channel {0} received {1} bytes with {2} bytes left in its window.", channel, consumed, window ) )
        {
        }
    }
}
