/*
 * Thrown when a channel is in a closed state. The message names the channel and the state through
 * their string forms.
 */
using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class SSHChannelClosedException : SSHException
    {
        public SSHChannelClosedException( SSHConnectionProtocolChannel channel, SSHConnectionProtocolChannelState state )
            : base( string.Format( "Channel {0} is {1}.", channel, state ) )
        {
        }
    }
}
