namespace Xceed.SSH.Client
{
  /// <summary>
  /// Answers the prompts of a keyboard-interactive exchange by setting each request's Response.
  /// </summary>
  public delegate void KeyBoardInteractiveAuthenticationHandler( string userName, string name, string instruction, string languageTag, KeyboardInteractiveRequest[] requests );
}
