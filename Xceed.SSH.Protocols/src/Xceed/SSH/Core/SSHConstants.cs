/*
 * Names the SSH message numbers used by this code as bytes equal to their wire IDs. The ranges
 * are: 1 to 6, generic transport; 20 and 21, algorithm negotiation; 30 and 31, key exchange; 50 to
 * 61, user authentication; 90 to 100, the connection protocol.
 */
namespace Xceed.SSH.Core
{
    public class SSHConstants
    {
        /// <summary>
        /// SSH message numbers (RFC 4250 section 4.1), named in traces.
        /// </summary>
        public enum PacketID : byte
        {
            SSH_MSG_DISCONNECT = 1,
            SSH_MSG_IGNORE = 2,
            SSH_MSG_UNIMPLEMENTED = 3,
            SSH_MSG_DEBUG = 4,
            SSH_MSG_SERVICE_REQUEST = 5,
            SSH_MSG_SERVICE_ACCEPT = 6,
            SSH_MSG_KEXINIT = 20,
            SSH_MSG_NEWKEYS = 21,
            /// <summary>
            /// Numbers 30 to 49 are specific to the key exchange method, so another method would
            /// give 30 and 31 other messages.
            /// </summary>
            SSH_MSG_KEXDH_INIT = 30,
            SSH_MSG_KEXDH_REPLY = 31,
            SSH_MSG_USERAUTH_REQUEST = 50,
            SSH_MSG_USERAUTH_FAILURE = 51,
            SSH_MSG_USERAUTH_SUCCESS = 52,
            SSH_MSG_USERAUTH_BANNER = 53,
            /// <summary>
            /// 60 and 61 carry these meanings only within keyboard-interactive; other
            /// authentication methods use 60 for other messages.
            /// </summary>
            SSH_MSG_USERAUTH_INFO_REQUEST = 60,
            SSH_MSG_USERAUTH_INFO_RESPONSE = 61,
            SSH_MSG_CHANNEL_OPEN = 90,
            SSH_MSG_CHANNEL_OPEN_CONFIRMATION = 91,
            SSH_MSG_CHANNEL_OPEN_FAILURE = 92,
            SSH_MSG_CHANNEL_WINDOW_ADJUST = 93,
            SSH_MSG_CHANNEL_DATA = 94,
            SSH_MSG_CHANNEL_EOF = 96,
            SSH_MSG_CHANNEL_CLOSE = 97,
            SSH_MSG_CHANNEL_REQUEST = 98,
            SSH_MSG_CHANNEL_SUCCESS = 99,
            SSH_MSG_CHANNEL_FAILURE = 100
        }
    }
}
