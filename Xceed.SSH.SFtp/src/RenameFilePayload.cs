/*
 * Encodes and decodes the SFTP rename request: the request ID, the old and new paths as UTF-8
 * strings, and then a flags word only when the negotiated version is 6 or above. Setting the SFtp
 * property records the server's effective version, or version 6 when the value is null. The size,
 * read and write methods all test that stored value, so the property must be set before any of
 * them runs.
 */
using System;
using System.Text;
using System.IO;
using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Rename files or folders
  /// </summary>
  public class RenameFilePayload : SFtpPayload, IRequiresSFtp
  {
    //#define SSH_FXP_RENAME					18

    //RENAME(id = REQUEST; )
    //  string	oldpath
    //	string	newpath
    //	uint32	flags	(version >= 6)

    public const byte PacketType = 18;
    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    /// <summary>
    /// Stays 0 until the SFtp setter runs, and DoGetCurrentSize, DoRead and DoWrite must all see
    /// the same value or the computed size and the bytes written disagree.
    /// </summary>
    protected int VersionInternal;

    public SFtp SFtp
    {
      set
      {
        int EffectiveVersion = Constants.SFtpVersion6;

        if( value != null )
          EffectiveVersion = value.EffectiveServerVersion;

        VersionInternal = EffectiveVersion;
      }
    }

    public string OldPath;
    public string NewPath;
    public SFtpConstants.RenameFlags Flags;

    protected override int DoGetCurrentSize()
    {
      int TotalSize = 0;
      TotalSize += base.DoGetCurrentSize();
      TotalSize += SSHString.GetSize( this.OldPath, Encoding.UTF8 );
      TotalSize += SSHString.GetSize( this.NewPath, Encoding.UTF8 );
      if( VersionInternal >= Constants.SFtpVersion6 )
        TotalSize += SSHUInt32.Size; //Flags

      return TotalSize;
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      this.OldPath = SSHString.Read( stream, Encoding.UTF8, ref count );
      this.NewPath = SSHString.Read( stream, Encoding.UTF8, ref count );
      // On older versions the flags are absent from the stream, so Flags keeps whatever value it
      // already had.
      if( VersionInternal >= Constants.SFtpVersion6 )
        this.Flags = (SFtpConstants.RenameFlags)SSHUInt32.Read( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      int Written = 0;

      Written += base.DoWrite( stream );
      Written += SSHString.Write( this.OldPath, Encoding.UTF8, stream );
      Written += SSHString.Write( this.NewPath, Encoding.UTF8, stream );
      if( VersionInternal >= Constants.SFtpVersion6 )
        Written += SSHUInt32.Write( (int)this.Flags, stream );

      return Written;
    }
  }
}
