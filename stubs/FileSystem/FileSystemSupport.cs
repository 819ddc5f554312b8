// Stand-in for the maker's Xceed.FileSystem library: batch updates, event contexts and the
// licenser, written for this project from its callers (SFtpFile, SFtpFolder, Client Licenser.cs).
using System.ComponentModel;

namespace Xceed.FileSystem
{
  /// <summary>
  /// An item whose attribute changes are staged between BeginUpdate and EndUpdate.
  /// </summary>
  public interface IBatchUpdateable
  {
    void BeginUpdate();

    void EndUpdate();
  }

  /// <summary>
  /// The context of one operation, passed to the Do* members.
  /// </summary>
  public class FileSystemEventsSession
  {
  }

  /// <summary>
  /// The event sink of file-system operations.
  /// </summary>
  public class FileSystemEvents
  {
  }

  /// <summary>
  /// This stand-in holds no licence: every key is refused.
  /// </summary>
  public static class Licenser
  {
    public static string LicenseKey
    {
      set
      {
        throw new LicenseException( typeof( Licenser ), null, "No licence key is valid with this stand-in of the maker's file-system library." );
      }
    }
  }
}
