/// <summary>
/// Holds version constants as strings, which C# copies into callers at compile time, and as
/// two-byte arrays whose elements stay writable despite readonly.
/// </summary>
internal class _XceedVersionInfo
{
  public const string BaseVersion = "6.4";
  public const string Version = "6.4.17456.00000";
  public static readonly byte[] DMSMinVersion = new byte[] { 6, 4 };
  public static readonly byte[] UploadLatestVersion = new byte[] { 3, 1 };
  public static readonly byte[] UploadMinVersion = new byte[] { 3, 1 };
}
