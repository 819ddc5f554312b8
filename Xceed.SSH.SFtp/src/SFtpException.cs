using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// An error of the SFTP layer.
  /// </summary>
  public class SFtpException : SSHException
  {
    public SFtpException( string message )
      : base( message )
    {
    }
  }
}
