/*
 * Carries file data sent by the server. The body is the Data bytes as one SSH string and, for
 * version 6 or later, an optional trailing end-of-file flag. The SFtp setter only records the
 * effective version, which is 6 when given null. Size, read and write all branch on that version.
 */
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  public class DataResponsePayload : SFtpPayload, IRequiresSFtp
  {
    /// <summary>
    /// Stays 0 until SFtp is assigned, so the end-of-file flag is then neither read nor written.
    /// </summary>
    protected int VersionInternal;
    public const byte PacketType = 103;
    public byte[] Data;
    public bool EOF;
    public int Offset;

    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    public SFtp SFtp
    {
      set
      {
        int effectiveVersion = Constants.SFtpVersion6;
        if( value != null )
          effectiveVersion = value.EffectiveServerVersion;

        this.VersionInternal = effectiveVersion;
      }
    }

    protected override int DoGetCurrentSize()
    {
      uint size = 0;

      size += ( uint )base.DoGetCurrentSize();
      size += ( uint )SSHString.GetSize( this.Data );

      // The flag byte is written only when EOF is true, so a false EOF adds nothing. For example,
      // 10 data bytes with EOF set at version 6 give the SSH string plus 1 byte.
      if( ( this.VersionInternal >= Constants.SFtpVersion6 ) && this.EOF )
        size++;

      return ( int )size;
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );
      SSHString.Read( stream, ref this.Data, ref count );
      if( this.VersionInternal >= Constants.SFtpVersion6 )
      {
        // The EOF is not required.
        try
        {
          // A body that ends right after Data leaves EOF at its earlier value, false on a new
          // instance.
          this.EOF = SSHBool.Read( stream, ref count );
        }
        catch( EndOfStreamException )
        {
        }
      }
    }

    protected override int DoWrite( Stream stream )
    {
      uint size = 0;

      size += ( uint )base.DoWrite( stream );
      size += ( uint )SSHString.Write( this.Data, stream );

      if( ( this.VersionInternal >= Constants.SFtpVersion6 ) && this.EOF )
        size += ( uint )SSHBool.Write( this.EOF, stream );

      return ( int )size;
    }
  }
}
