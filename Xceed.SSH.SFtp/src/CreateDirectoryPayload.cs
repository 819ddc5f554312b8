/*
 * Asks for a directory to be created. The body is the Path as a UTF-8 SSH string, followed by an
 * Attrs block. Both constructors go through the SFtp setter, so Attributes exists and carries the
 * server version before any read or write. The version is 6 when there is no session, and
 * reassigning SFtp later updates it in place.
 */
using System;
using System.IO;
using System.Text;
using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  public class CreateDirectoryPayload : SFtpPayload, IRequiresSFtp
  {
    protected SFtp SFtpInternal;
    public const byte PacketType = 14;
    public string Path;
    public Attrs Attributes;

    /// <summary>
    /// Passing null gives Attributes the default version 6 encoding.
    /// </summary>
    public CreateDirectoryPayload()
      : this( null )
    {

    }

    public CreateDirectoryPayload( SFtp sftp )
    {
      this.SFtp = sftp;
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
      return ( base.DoGetCurrentSize()
             + SSHString.GetSize( this.Path, Encoding.UTF8 )
             + Attrs.GetSize( this.Attributes ) );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      this.Path = SSHString.Read( stream, Encoding.UTF8, ref count );

      // The Attrs block follows the path on the wire, so the path must be read first.
      this.Attributes.ReadPayload( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( base.DoWrite( stream )
             + SSHString.Write( this.Path, Encoding.UTF8, stream )
             + this.Attributes.WritePayload( stream ) );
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
        int effectiveVersion = Constants.SFtpVersion6;
        if( value != null )
          effectiveVersion = value.EffectiveServerVersion;

        if( this.Attributes == null )
          this.Attributes = new Attrs();

        this.Attributes.Version = effectiveVersion;
      }
    }
  }
}
