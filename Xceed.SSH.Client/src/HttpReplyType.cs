namespace Xceed.SSH.Client
{
  /// <summary>
  /// The class of an HTTP proxy reply by its status code; Incomplete until its headers end.
  /// </summary>
  public enum HttpReplyType
  {
    Incomplete,
    Informational,
    Success,
    Redirection,
    ClientError,
    ServerError,
    Invalid
  }
}
