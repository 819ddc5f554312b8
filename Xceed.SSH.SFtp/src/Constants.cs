namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// The SFTP protocol versions that the packet classes compare with.
  /// </summary>
  public class Constants
  {
    /// <summary>
    /// What VersionPayload reports for a version 3 reply that carries no extensions.
    /// </summary>
    public const int SFtpVersion2 = 2;
    public const int SFtpVersion3 = ( int )SFtpConstants.ProtocolVersion.v3;
    public const int SFtpVersion6 = ( int )SFtpConstants.ProtocolVersion.v6;
  }
}
