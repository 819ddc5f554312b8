namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// The server's version differs from the one the client asked for and is not one that the
  /// client can use instead (3 or 6).
  /// </summary>
  public class UnsupportedSFtpVersionException : SFtpException
  {
    public UnsupportedSFtpVersionException( int clientVersion, int serverVersion )
      : base( string.Format( "The SFtp server's protocol version {1} is not supported; the client asked for version {0}.", clientVersion, serverVersion ) )
    {
    }
  }
}
