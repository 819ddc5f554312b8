/*
 * Builds the attribute request for a path: the SFtpPayload base fields, then the path as a UTF-8
 * SSH string, then a flags word only for version 6 and later. Size, read and write each ask
 * GetEffectiveSFtpVersion for the version of the session held in SFtpInternal. The SFtp property
 * should therefore be set before these calls and kept the same between them, or the counted size
 * and the written bytes can disagree.
 */
using System;
using System.IO;
using System.Text;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Request for a path's attributes. The flags word is sent only from version 6 on.
  /// </summary>
  public class GetFileAttributesPayload : SFtpPayload, IRequiresSFtp
  {
    protected SFtp SFtpInternal;
    public const byte PacketType = 17;
    public string Path;
    public SFtpConstants.ValidAttributeFlags Flags;

    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    protected override int DoGetCurrentSize()
    {
      int version = SFtpPayload.GetEffectiveSFtpVersion( this.SFtpInternal );
      uint size = 0;

      size += ( uint )base.DoGetCurrentSize();
      size += ( uint )Core.SSHString.GetSize( this.Path, Encoding.UTF8 );

      // Four bytes for the flags word, present only when it is also read and written.
      if( version >= Constants.SFtpVersion6 )
        size += Core.SSHUInt32.Size;

      return ( int )size;
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      int version = SFtpPayload.GetEffectiveSFtpVersion( this.SFtpInternal );

      // Base fields come first on the wire, so they are read before the path.
      base.DoRead( stream, ref count );

      this.Path = Core.SSHString.Read( stream, Encoding.UTF8, ref count );
      // Below version 6 nothing is read here, and Flags keeps whatever value it had before.
      if( version >= Constants.SFtpVersion6 )
        this.Flags = ( SFtpConstants.ValidAttributeFlags )Core.SSHUInt32.Read( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      int version = SFtpPayload.GetEffectiveSFtpVersion( this.SFtpInternal );
      uint size = 0;

      size += ( uint )base.DoWrite( stream );
      size += ( uint )Core.SSHString.Write( this.Path, Encoding.UTF8, stream );

      if( version >= Constants.SFtpVersion6 )
        size += ( uint )Core.SSHUInt32.Write( ( int )this.Flags, stream );

      return ( int )size;
    }

    public SFtp SFtp
    {
      get
      {
        return this.SFtpInternal;
      }

      set
      {
        this.SFtpInternal = value;
      }
    }
  }
}
