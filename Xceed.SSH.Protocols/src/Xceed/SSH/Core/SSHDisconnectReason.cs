/*
 * Disconnect reason codes as sent in SSH_MSG_DISCONNECT, numbered 1 to 15; SSHClient.Disconnect
 * sends ByApplication.
 */
namespace Xceed.SSH.Core
{
    public enum SSHDisconnectReason
    {
        HostNotAllowedToConnect = 1,
        ProtocolError = 2,
        KeyExchangeFailed = 3,
        /// <summary>
        /// Code 4 is reserved by the protocol.
        /// </summary>
        Reserved = 4,
        MacError = 5,
        CompressionError = 6,
        ServiceNotAvailable = 7,
        ProtocolVersionNotSupported = 8,
        HostKeyNotVerifiable = 9,
        ConnectionLost = 10,
        ByApplication = 11,
        TooManyConnections = 12,
        AuthCancelledByUser = 13,
        NoMoreAuthMethodsAvailable = 14,
        IllegalUserName = 15
    }
}
