using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Base of every SFTP packet: the type byte (ID), counted by the inherited DoGetCurrentSize,
  /// then the fields of the derived class. Request IDs are added by SFtpPayload.
  /// </summary>
  public abstract class SFtpPayloadBase : SSHPacketPayload
  {
    protected SFtpPayloadBase()
    {
    }
  }
}
