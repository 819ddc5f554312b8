using Xceed.SSH.Protocols;

namespace Xceed.SSH.Client
{
  /// <summary>
  /// The channel states as the SFTP layer sees them; SFTP packets go out only when Connected.
  /// </summary>
  public enum SFtpChannelState
  {
    Connected = SSHConnectionProtocolChannelState.Opened
  }
}
