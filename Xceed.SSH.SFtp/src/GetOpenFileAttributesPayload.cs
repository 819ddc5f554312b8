/*
 * Requests the attributes of an open file by handle. The body is the Handle as an SSH string and,
 * for version 6 or later, a 32-bit mask of the attribute fields wanted. Size, read and write each
 * call SFtpPayload.GetEffectiveSFtpVersion with the stored session. As a result, the Flags field
 * appears or is omitted consistently across all three.
 */
using System;
using System.IO;

namespace Xceed.SSH.SFtp
{
  public class GetOpenFileAttributesPayload : SFtpPayload, IRequiresSFtp
  {
    protected SFtp SFtpInternal;
    public const byte PacketType = 8;
    public byte[] Handle;
    /// <summary>
    /// Ignored below version 6: it is neither read nor written, and a read leaves any earlier value
    /// in place.
    /// </summary>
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
      size += ( uint )Core.SSHString.GetSize( this.Handle );

      if( version >= Constants.SFtpVersion6 )
        size += Core.SSHUInt32.Size;

      return ( int )size;
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      int version = SFtpPayload.GetEffectiveSFtpVersion( this.SFtpInternal );

      base.DoRead( stream, ref count );

      Core.SSHString.Read( stream, ref this.Handle, ref count );
      if( version >= Constants.SFtpVersion6 )
        this.Flags = ( SFtpConstants.ValidAttributeFlags )Core.SSHUInt32.Read( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      int version = SFtpPayload.GetEffectiveSFtpVersion( this.SFtpInternal );
      uint size = 0;

      size += ( uint )base.DoWrite( stream );
      size += ( uint )Core.SSHString.Write( this.Handle, stream );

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
