namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// A payload whose layout depends on the negotiated version. SFtpPacketIOManager assigns the
  /// session before sending it and before reading it.
  /// </summary>
  public interface IRequiresSFtp
  {
    SFtp SFtp
    {
      set;
    }
  }
}
