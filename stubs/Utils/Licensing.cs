// Stand-in for the maker's Xceed.Utils library: licensing (Xceed.Utils.Licensing), written for
// this project from its callers (the Licenser.cs of 001 and 003). It refuses every key.
using System;
using System.ComponentModel;

namespace Xceed.Utils.Licensing
{
  /// <summary>
  /// A product licence. None can be made with this stand-in.
  /// </summary>
  public abstract class XceedLicense
  {
    public abstract string Product { get; }

    public abstract int VersionMajor { get; }

    public abstract int VersionMinor { get; }

    private protected static LicenseException Refuse( Type type )
    {
      return new LicenseException( type, null, "No licence key is valid with this stand-in of the maker's licensing library." );
    }
  }

  public abstract class SFtpLicense : XceedLicense
  {
    /// <summary>
    /// Always throws LicenseException: no key, the empty one included, is valid.
    /// </summary>
    public static XceedLicense CreateLicense( string licenseKey, Type type )
    {
      throw Refuse( type );
    }
  }

  public abstract class SSHClientLicense : XceedLicense
  {
    /// <summary>
    /// Always throws LicenseException: no key, the empty one included, is valid.
    /// </summary>
    public static XceedLicense CreateLicense( string licenseKey, Type type )
    {
      throw Refuse( type );
    }
  }
}
