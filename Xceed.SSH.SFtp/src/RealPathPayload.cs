/*
 * Asks the server to resolve a path. The body is OriginalPath and, from version 6, an optional
 * control byte and any number of compose paths running to the end of the message. The SFtp setter
 * records only the effective version, 6 when given null. Until the setter runs, VersionInternal is
 * 0 and only OriginalPath is handled.
 */
using System.Collections.Generic;
using System.IO;

namespace Xceed.SSH.SFtp
{
  public class RealPathPayload : SFtpPayload, IRequiresSFtp
  {
    protected int VersionInternal;
    public const byte PacketType = 16;
    public string OriginalPath;
    /// <summary>
    /// Nullable so that the absence of a control byte is distinct from every value. Writing omits
    /// the byte only when this is null and ComposePaths is empty.
    /// </summary>
    public SFtpConstants.RealPathControl? ControlByte;
    public List<string> ComposePaths;

    public RealPathPayload()
    {
      this.ComposePaths = new List<string>();
    }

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
      size += ( uint )Core.SSHString.GetSize( this.OriginalPath, System.Text.Encoding.UTF8 );
      if( this.VersionInternal >= Constants.SFtpVersion6 )
      {
        // Counts one byte whether the value comes from ControlByte or from the default chosen in
        // DoWrite.
        if( this.ControlByte != null || this.ComposePaths.Count > 0 )
          size++;

        foreach( string composePath in this.ComposePaths )
        {
          size += ( uint )Core.SSHString.GetSize( composePath, System.Text.Encoding.UTF8 );
        }
      }

      return ( int )size;
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );
      this.OriginalPath = Core.SSHString.Read( stream, System.Text.Encoding.UTF8, ref count );
      if( this.VersionInternal >= Constants.SFtpVersion6 )
      {
        // From version 6 the control byte and the compose paths are optional; they are read up
        // to the end of the message.
        this.ComposePaths.Clear();
        // A message ending after the path leaves no control byte, and one ending after the
        // control byte leaves ComposePaths empty.
        try
        {
          this.ControlByte = ( SFtpConstants.RealPathControl )Core.SSHByte.Read( stream, ref count );
          // No count precedes the compose paths, so the loop exits only through
          // EndOfStreamException. For example, two trailing strings yield two entries.
          while( true )
          {
            this.ComposePaths.Add( Core.SSHString.Read( stream, System.Text.Encoding.UTF8, ref count ) );
          }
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
      size += ( uint )Core.SSHString.Write( this.OriginalPath, System.Text.Encoding.UTF8, stream );
      if( this.VersionInternal >= Constants.SFtpVersion6 )
      {
        // Compose paths need a preceding control byte, so SSH_FXP_REALPATH_STAT_IF is written as
        // the default when ControlByte is null but paths exist.
        if( this.ControlByte != null )
          size += ( uint )Core.SSHByte.Write( ( byte )this.ControlByte, stream );
        else if( this.ComposePaths.Count > 0 )
          size += ( uint )Core.SSHByte.Write( ( byte )SFtpConstants.RealPathControl.SSH_FXP_REALPATH_STAT_IF, stream );

        foreach( string composePath in this.ComposePaths )
        {
          size += ( uint )Core.SSHString.Write( composePath, System.Text.Encoding.UTF8, stream );
        }
      }

      return ( int )size;
    }
  }
}
