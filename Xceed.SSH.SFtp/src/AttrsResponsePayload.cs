/*
 * Carries a file-attributes reply. After the SFtpPayload fields, the body is a single Attrs block,
 * and it is sized, read and written in that order. Assigning SFtp stamps the Attrs with the
 * session's effective server version, which is 6 when no session is given. That version governs
 * how the block is encoded, so SFtp should be set before reading or writing.
 */
using System;
using System.IO;

namespace Xceed.SSH.SFtp
{
  public class AttrsResponsePayload : SFtpPayload, IRequiresSFtp
  {
    protected SFtp SFtpInternal;

    public const byte PacketType = 105;
    public Attrs Attributes;

    public AttrsResponsePayload()
    {
      // Created here so that reading can fill the block even before any session is assigned.
      this.Attributes = new Attrs();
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
      return (base.DoGetCurrentSize() + Attrs.GetSize( this.Attributes ));
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );
      this.Attributes.ReadPayload( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( base.DoWrite( stream ) + this.Attributes.WritePayload( stream ) );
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

        // Recreates the block if a caller set Attributes to null, so the version below always has
        // a target.
        if( this.Attributes == null )
          this.Attributes = new Attrs();

        this.Attributes.Version = effectiveVersion;
      }
    }
  }
}
