/*
 * One directory-listing entry: Filename, then a Longname at protocol version 3 and below, then an
 * Attrs block. The constructor fixes Version, which decides the layout in size, read and write
 * alike. It also gives the Attrs block the same version, so the entry encodes consistently.
 */
using System;
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  public class FilenameAttributesPair : SSHPayload
  {
    /// <summary>
    /// DoRead copies this value into Attributes before reading; sizing and writing use whatever
    /// version Attributes already holds.
    /// </summary>
    public int Version;
    public string Filename;
    public string Longname;
    public Attrs Attributes;

    public FilenameAttributesPair( int version )
    {
      this.Version = version;
      this.Attributes = new Attrs();
      this.Attributes.Version = version;
    }

    public static int GetSize( FilenameAttributesPair filenameAttributesPair )
    {
      return filenameAttributesPair.GetCurrentSize();
    }

    protected override int DoGetCurrentSize()
    {
      uint size = 0;

      size += ( uint )SSHString.GetSize( this.Filename, Encoding.UTF8 );
      if( this.Version <= Constants.SFtpVersion3 )
        size += ( uint )SSHString.GetSize( this.Longname, Encoding.UTF8 );
      size += ( uint )this.Attributes.GetCurrentSize();

      return ( int )size;
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      this.Filename = SSHString.Read( stream, Encoding.UTF8, ref count );
      if( this.Version <= Constants.SFtpVersion3 )
        this.Longname = SSHString.Read( stream, Encoding.UTF8, ref count );
      else
        this.Longname = string.Empty;

      this.Attributes.Version = this.Version;
      this.Attributes.ReadPayload( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      uint size = 0;

      size += ( uint )SSHString.Write( this.Filename, Encoding.UTF8, stream );
      if( this.Version <= Constants.SFtpVersion3 )
        size += ( uint )SSHString.Write( this.Longname, Encoding.UTF8, stream );
      size += ( uint )this.Attributes.WritePayload( stream );

      return ( int )size;
    }
  }
}
