namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// The server answered a request with a status that the caller takes as a failure.
  /// </summary>
  public class SFtpStatusResponseException : SFtpException
  {
    protected StatusResponsePayload StatusResponseInternal;

    public SFtpStatusResponseException( StatusResponsePayload statusResponse, string format, params object[] args )
      : base( string.Format( format, args ) )
    {
      this.StatusResponseInternal = statusResponse;
    }

    /// <summary>
    /// The server's reply, with its code and message.
    /// </summary>
    public StatusResponsePayload StatusResponse
    {
      get
      {
        return this.StatusResponseInternal;
      }
    }
  }
}
