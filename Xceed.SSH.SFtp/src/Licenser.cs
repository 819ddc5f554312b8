/*
 * Keeps a process-wide list of license objects with at most one entry per product and major/minor
 * version, replacing a matching entry when a new one is added. Setting LicenseKey builds and
 * stores a license from the key. VerifyLicense builds one from an empty key only when the list is
 * empty and the code is not running at design time.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

using Xceed.Utils.Licensing;


namespace Xceed.SSH.SFtp
{
  public static class Licenser
  {
    private static List<Xceed.Utils.Licensing.XceedLicense> LicenseList = new List<Xceed.Utils.Licensing.XceedLicense>();

    /// <summary>
    /// Gets or sets the license key for your copy of Xceed SFTP.
    /// </summary>
    public static string LicenseKey
    {
      get
      {
        return _licenseKey;
      }
      set
      {
        if( value == null )
          throw new ArgumentNullException( "LicenseKey" );

        // The license is built before the field is assigned, so if CreateNewLicense throws,
        // LicenseKey keeps its previous value.
        CreateNewLicense( value );
        _licenseKey = value;
      }
    }
    
    internal static void VerifyLicense()
    {
      if( ( LicenseList.Count == 0 ) && ( LicenseManager.UsageMode != LicenseUsageMode.Designtime ) )
        CreateNewLicense( string.Empty );
    }


    private static void CreateNewLicense( string licenseKey )
    {
      XceedLicense NewLicense = SFtpLicense.CreateLicense( licenseKey, typeof( Licenser ) );

      lock( ( (System.Collections.ICollection)LicenseList ).SyncRoot )
      {
        //if a trial license is replaced with a normal license
        //lets remove the existing one
        foreach( SFtpLicense ExistingLicense in LicenseList )
        {
          if( ExistingLicense.Product == NewLicense.Product &&
              ExistingLicense.VersionMajor == NewLicense.VersionMajor &&
              ExistingLicense.VersionMinor == NewLicense.VersionMinor )
          {
            // The break right after Remove matters, because continuing the foreach over the
            // changed list would throw.
            LicenseList.Remove( ExistingLicense );
            break;
          }
        }

        LicenseList.Add( NewLicense );
      }
    }

    static private string _licenseKey = string.Empty;
  }
}
