/*
 * Keeps a process-wide list of license objects built from license keys, and passes each key that
 * is set on to the file system and SFTP licensers. Setting LicenseKey builds a license and
 * replaces any listed entry with the same product and version, then stores the key. VerifyLicense
 * adds a default license built from an empty key when the list is empty outside design time.
 * Changes to the list are made while holding its collection SyncRoot.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Xceed.SSH.Protocols;
using Xceed.Utils.Licensing;
using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  public static class Licenser
  {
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

        // The license is built before the key is stored, so if CreateLicense throws, LicenseKey
        // keeps its earlier value and the other licensers are not updated.
        CreateNewLicense( value );
        _licenseKey = value;

        Xceed.FileSystem.Licenser.LicenseKey = _licenseKey;
        Xceed.SSH.SFtp.Licenser.LicenseKey = _licenseKey;
        SSHHostKeyUtils.GetHostKeyLength( null, null );

        SSHBool sshBool = new SSHBool();
        sshBool.Value = true;
      }
    }

    internal static void VerifyLicense()
    {
      if( ( LicenseList.Count == 0 ) &&
          ( LicenseManager.UsageMode != LicenseUsageMode.Designtime ) )
      {
        // No license was found, so a default license is created from an empty key.
        CreateNewLicense( string.Empty );
      }
    }

    private static void CreateNewLicense( string licenseKey )
    {
      XceedLicense license = SSHClientLicense.CreateLicense( licenseKey, typeof( Licenser ) );
      lock( ( ( System.Collections.ICollection )LicenseList ).SyncRoot )
      {
        // Only the first entry matching product, major and minor version is removed, so each such
        // version keeps a single license. Breaking right after Remove also keeps the foreach from
        // continuing over a list that has just changed.
        foreach( SSHClientLicense licenseItem in LicenseList )
        {
          if( licenseItem.Product == license.Product &&
              licenseItem.VersionMajor == license.VersionMajor &&
              licenseItem.VersionMinor == license.VersionMinor )
          {
            LicenseList.Remove( licenseItem );
            break;
          }
        }

        LicenseList.Add( license );
      }
    }

    static List<XceedLicense> LicenseList = new List<XceedLicense>();
    /// <summary>
    /// Starts as an empty string, so reading LicenseKey before any assignment returns an empty
    /// string, not null.
    /// </summary>
    private static string _licenseKey = string.Empty;
  }
}
