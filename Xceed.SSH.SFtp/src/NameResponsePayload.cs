/*
 * Returns a list of names with attributes: a 32-bit entry count, that many FilenameAttributesPair
 * entries, and an optional end-of-list boolean. Each entry's layout depends on the effective
 * server version. DoRead takes that version from the stored SFtp, or 6 when none is set, and
 * passes it to every entry it creates. When writing, each supplied entry is encoded with the
 * version it was built with.
 */
using System.Collections.Generic;
using System.IO;

namespace Xceed.SSH.SFtp
{
  public class NameResponsePayload : SFtpPayload, IRequiresSFtp
  {
    protected SFtp SFtpInternal;
    public const byte PacketType = 104;
    public FilenameAttributesPair[] FilenameAttributesPairs;
    public bool EndOfList;

    public NameResponsePayload()
      : this( null )
    {
    }

    public NameResponsePayload( SFtp sftp )
    {
      this.SFtpInternal = sftp;
    }

    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    protected override int DoGetCurrentSize()
    {
      uint size = 0;
      size += ( uint )base.DoGetCurrentSize();
      // The count is present even with no entries, so a null or empty list still adds one 32-bit
      // value.
      size += Core.SSHUInt32.Size;  // FilenameAttributesPair count

      if( this.FilenameAttributesPairs != null )
      {
        foreach( FilenameAttributesPair filenameAttributesPair in this.FilenameAttributesPairs )
        {
          size += ( uint )filenameAttributesPair.GetCurrentSize();
        }
      }

      // Matches DoWrite, which emits the flag byte only when EndOfList is true.
      if( this.EndOfList )
        size++;

      return ( int )size;
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      // Entries follow the count back to back with no separators; for example, a count of 3
      // consumes three entries before the optional flag.
      uint filenameAttributesPairsCount = ( uint )Core.SSHUInt32.Read( stream, ref count );
      List<FilenameAttributesPair> filenameAttributesPairs = new List<FilenameAttributesPair>();
      int version = Constants.SFtpVersion6;
      if( this.SFtpInternal != null )
        version = this.SFtpInternal.EffectiveServerVersion;
      for( uint i = 0; i < filenameAttributesPairsCount; i++ )
      {
        FilenameAttributesPair filenameAttributesPair = new FilenameAttributesPair( version );
        filenameAttributesPair.ReadPayload( stream, ref count );
        filenameAttributesPairs.Add( filenameAttributesPair );
      }
      this.FilenameAttributesPairs = filenameAttributesPairs.ToArray();

      // The EndOfList field is optional.
      try
      {
        // A body that ends right after the last entry leaves EndOfList unchanged, which is false
        // on a new instance.
        this.EndOfList = Core.SSHBool.Read( stream, ref count );
      }
      catch( EndOfStreamException )
      {
      }
    }

    protected override int DoWrite( Stream stream )
    {
      uint size = 0;
      size += ( uint )base.DoWrite( stream );
      size += ( uint )Core.SSHUInt32.Write( this.FilenameAttributesPairs.Length, stream );
      foreach( FilenameAttributesPair filenameAttributesPair in this.FilenameAttributesPairs )
      {
        size += ( uint )filenameAttributesPair.WritePayload( stream );
      }

      if( this.EndOfList )
        size += ( uint )Core.SSHBool.Write( this.EndOfList, stream );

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
