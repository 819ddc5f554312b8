/*
 * Encodes and decodes the SFTP set-attributes request: the request ID, a UTF-8 path, and then an
 * attribute block whose layout follows Attrs.Version. Assigning the SFtp property copies the
 * server's effective version, or version 6 when the value is null, into Attributes. It creates an
 * Attrs first if none is held, so the property should be set before sizing or writing.
 */
using System;
using System.Text;
using System.IO;
using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Write the attributes to a file or a folder
  /// </summary>
  public class SetFileAttributesPayload : SFtpPayload, IRequiresSFtp
  {
    //#define SSH_FXP_SETSTAT				 9

    //SETSTAT(id = REQUEST)
    //	string	path
    //	ATTRS	attrs

    public const byte PacketType = 9;
    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    protected SFtp SFtpInternal;
    public string Path;
    public Attrs Attributes;

    public SetFileAttributesPayload()
    {
      this.Attributes = new Attrs();
    }

    /// <summary>
    /// Stores the given instance itself, so the later SFtp setter also changes Version on the
    /// caller's object.
    /// </summary>
    public SetFileAttributesPayload( Attrs attrs )
    {
      this.Attributes = attrs;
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

        int EffectiveVersion;
        if( value != null )
        {
          EffectiveVersion = value.EffectiveServerVersion;
        }
        else
        {
          EffectiveVersion = Constants.SFtpVersion6;
        }

        if( this.Attributes == null )
        {
          this.Attributes = new Attrs();
        }

        this.Attributes.Version = EffectiveVersion;
      }
    }

    protected override int DoGetCurrentSize()
    {
      return 0
        + base.DoGetCurrentSize()
        + SSHString.GetSize( this.Path, Encoding.UTF8 )
        + Attrs.GetSize( this.Attributes );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      this.Path = SSHString.Read( stream, Encoding.UTF8, ref count );
      // Decodes into the existing Attrs instance, so Attributes must be non-null here, which the
      // parameterless constructor ensures.
      this.Attributes.ReadPayload( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return 0
        + base.DoWrite( stream )
        + SSHString.Write( this.Path, Encoding.UTF8, stream )
        + this.Attributes.WritePayload( stream );
    }
  }
}
