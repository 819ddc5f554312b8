// Stand-in for the maker's Xceed.Utils library: path helpers (Xceed.Utils.Paths), written for this
// project from its callers (SFtpClient, SFtpSession).
namespace Xceed.Utils.Paths
{
  /// <summary>
  /// Path helpers on the separator of the file-system view (System.IO.Path's). Trailing
  /// separators are ignored, so "/" has an empty name and "/a/" the name "a".
  /// </summary>
  public static class Path
  {
    public static readonly char DirectorySeparatorChar = System.IO.Path.DirectorySeparatorChar;

    /// <summary>
    /// The last segment: "/a/b" gives "b", "/" gives "".
    /// </summary>
    public static string GetFileNameSimple( string path )
    {
      string trimmed = path.TrimEnd( DirectorySeparatorChar );

      return trimmed.Substring( trimmed.LastIndexOf( DirectorySeparatorChar ) + 1 );
    }

    /// <summary>
    /// What precedes the last segment: "/a/b" gives "/a"; "/a", "a" and "/" give "".
    /// </summary>
    public static string GetDirectoryNameSimple( string path )
    {
      string trimmed = path.TrimEnd( DirectorySeparatorChar );
      int index = trimmed.LastIndexOf( DirectorySeparatorChar );

      return ( index < 0 ) ? string.Empty : trimmed.Substring( 0, index );
    }
  }
}
