/*
 * Byte-typed message codes whose values come from SSHConstants.PacketID.
 */
namespace Xceed.SSH.Core
{
    public enum MessageCode : byte
    {
        SSH_MSG_CHANNEL_DATA = SSHConstants.PacketID.SSH_MSG_CHANNEL_DATA
    }
}
