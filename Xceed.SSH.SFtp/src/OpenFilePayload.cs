/*
 * Asks to open or create a file. From version 6 the body is Filename, then DesiredAccess and Flags
 * as two 32-bit values, then an Attrs block. Below version 6, ToOpenFileFlagsV3 folds
 * DesiredAccess and Flags into one 32-bit value of older open flags. The version comes from the
 * stored session, or is 6 when there is none. Both constructors run the SFtp setter, so Attributes
 * exists and carries that version.
 */
using System;
using System.IO;
using System.Text;

namespace Xceed.SSH.SFtp
{
  public class OpenFilePayload : SFtpPayload, IRequiresSFtp
  {
    /// <summary>
    /// Any of these access bits in DesiredAccess turns on the older read flag.
    /// </summary>
    protected const SFtpConstants.AccessFlags OpenFileFlagsV3ReadMask = ( SFtpConstants.AccessFlags.ACE4_READ_DATA | SFtpConstants.AccessFlags.ACE4_READ_NAMED_ATTRS | SFtpConstants.AccessFlags.ACE4_READ_ATTRIBUTES | SFtpConstants.AccessFlags.ACE4_READ_ACL );
    /// <summary>
    /// Any of these access bits in DesiredAccess turns on the older write flag.
    /// </summary>
    protected const SFtpConstants.AccessFlags OpenFileFlagsV3WriteMask = ( SFtpConstants.AccessFlags.ACE4_WRITE_DATA | SFtpConstants.AccessFlags.ACE4_WRITE_NAMED_ATTRS | SFtpConstants.AccessFlags.ACE4_WRITE_ATTRIBUTES | SFtpConstants.AccessFlags.ACE4_WRITE_ACL | SFtpConstants.AccessFlags.ACE4_WRITE_OWNER );
    /// <summary>
    /// Either append flag maps to the single older append flag.
    /// </summary>
    protected const SFtpConstants.OpenFileFlags OpenFileFlagsV3AppendMask = ( SFtpConstants.OpenFileFlags.SSH_FXF_APPEND_DATA | SFtpConstants.OpenFileFlags.SSH_FXF_APPEND_DATA_ATOMIC );
    protected SFtp SFtpInternal;
    public const byte PacketType = 3;
    public string Filename;
    public SFtpConstants.AccessFlags DesiredAccess;
    public SFtpConstants.OpenFileFlags Flags;
    public Attrs Attributes;

    public OpenFilePayload()
      : this( null )
    {
    }

    public OpenFilePayload( SFtp sftp )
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
      uint size = 0;
      int version = Constants.SFtpVersion6;

      if( this.SFtpInternal != null )
        version = this.SFtpInternal.EffectiveServerVersion;

      size += ( uint )base.DoGetCurrentSize();
      size += ( uint )Core.SSHString.GetSize( this.Filename, Encoding.UTF8 );

      if( version >= Constants.SFtpVersion6 )
      {
        size += Core.SSHUInt32.Size; // For the DesiredAccess field.
        size += Core.SSHUInt32.Size; // For the Flags field.
      }
      else
      {
        size += Core.SSHUInt32.Size; // For the Flags field.
      }

      size += ( uint )Attrs.GetSize( this.Attributes );

      return ( int )size;
    }

    protected override int DoWrite( Stream stream )
    {
      uint size = 0;
      int version = Constants.SFtpVersion6;

      if( this.SFtpInternal != null )
        version = this.SFtpInternal.EffectiveServerVersion;

      size += ( uint )base.DoWrite( stream );
      size += ( uint )Core.SSHString.Write( this.Filename, Encoding.UTF8, stream );

      if( version >= Constants.SFtpVersion6 )
      {
        size += ( uint )Core.SSHUInt32.Write( ( int )this.DesiredAccess, stream );
        size += ( uint )Core.SSHUInt32.Write( ( int )this.Flags, stream );
      }
      else
      {
        // Convert flags to V3 flags.
        SFtpConstants.OpenFileFlagsV3 flags = OpenFilePayload.ToOpenFileFlagsV3( this.DesiredAccess, this.Flags );
        // Below version 6 only the converted value is sent. Access bits outside the read and write
        // masks, and flag bits outside append and disposition, are therefore not transmitted.
        size += ( uint )Core.SSHUInt32.Write( ( int )flags, stream );
      }

      size += ( uint )this.Attributes.WritePayload( stream );

      return ( int )size;
    }

    /// <summary>
    /// Builds the older flags bit by bit. For example, ACE4_READ_DATA with SSH_FXF_OPEN_OR_CREATE
    /// gives SSH_FXF_READ | SSH_FXF_CREAT. ACE4_WRITE_DATA with SSH_FXF_CREATE_NEW gives
    /// SSH_FXF_WRITE | SSH_FXF_CREAT | SSH_FXF_EXCL.
    /// </summary>
    public static SFtpConstants.OpenFileFlagsV3 ToOpenFileFlagsV3( SFtpConstants.AccessFlags desiredAccess, SFtpConstants.OpenFileFlags flags )
    {
      SFtpConstants.OpenFileFlagsV3 result = 0;

      if( 0 != ( desiredAccess & ( OpenFilePayload.OpenFileFlagsV3ReadMask ) ) )
        result |= SFtpConstants.OpenFileFlagsV3.SSH_FXF_READ;

      if( 0 != ( desiredAccess & ( OpenFilePayload.OpenFileFlagsV3WriteMask ) ) )
        result |= SFtpConstants.OpenFileFlagsV3.SSH_FXF_WRITE;

      if( 0 != ( flags & ( OpenFilePayload.OpenFileFlagsV3AppendMask ) ) )
        result |= SFtpConstants.OpenFileFlagsV3.SSH_FXF_APPEND;

      // The disposition is a field masked out of Flags rather than independent bits, so at most
      // one case matches. A disposition value with no case below adds neither create nor truncate
      // bits.
      switch( flags & SFtpConstants.OpenFileFlags.SSH_FXF_ACCESS_DISPOSITION )
      {
        case SFtpConstants.OpenFileFlags.SSH_FXF_CREATE_NEW:
          result |= ( SFtpConstants.OpenFileFlagsV3.SSH_FXF_CREAT | SFtpConstants.OpenFileFlagsV3.SSH_FXF_EXCL );
          break;

        case SFtpConstants.OpenFileFlags.SSH_FXF_CREATE_TRUNCATE:
        // Truncating an existing file is sent with the create bit as well, the same as
        // create-truncate.
        case SFtpConstants.OpenFileFlags.SSH_FXF_TRUNCATE_EXISTING:
          result |= ( SFtpConstants.OpenFileFlagsV3.SSH_FXF_CREAT | SFtpConstants.OpenFileFlagsV3.SSH_FXF_TRUNC );
          break;

        case SFtpConstants.OpenFileFlags.SSH_FXF_OPEN_OR_CREATE:
          result |= SFtpConstants.OpenFileFlagsV3.SSH_FXF_CREAT;
          break;
      }

      return result;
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

        // Recreates the block if Attributes was set to null, so it exists with the session version
        // once the setter runs.
        if( this.Attributes == null )
          this.Attributes = new Attrs();

        this.Attributes.Version = effectiveVersion;
      }
    }
  }
}
