/*
 * Encodes and decodes the SFTP status response: the request ID, a 32-bit status code, a UTF-8
 * message and an ASCII language tag.
 */
using System.Text;
using System.IO;
using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  public class StatusResponsePayload : SFtpPayload
  {
    //#define SSH_FXP_STATUS            101

    //		STATUS(id = RESPONSE;)
    //  uint32	error/status code
    //  string	error message (ISO-10646 UTF-8 [RFC-2279])
    //  string	language tag (as defined in [RFC-1766])

    public const byte PacketType = 101;
    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    public SFtpConstants.StatusResponse Code;
    public string Message;
    public string LanguageTag;

    protected override int DoGetCurrentSize()
    {
      // Each string's size is measured with the same encoding used to write it. Changing one
      // without the other would make the declared size differ from the bytes written whenever the
      // text has non-ASCII characters.
      return 0
        + base.DoGetCurrentSize()
        + SSHUInt32.Size //Code
        + SSHString.GetSize( this.Message, Encoding.UTF8 )
        + SSHString.GetSize( this.LanguageTag, Encoding.ASCII );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      // The raw integer is cast straight to the enum, so a code outside its named values is kept
      // as it is.
      this.Code = (SFtpConstants.StatusResponse)SSHUInt32.Read( stream, ref count );
      this.Message = SSHString.Read( stream, Encoding.UTF8, ref count );
      this.LanguageTag = SSHString.Read( stream, Encoding.ASCII, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return 0
        + base.DoWrite( stream )
        + SSHUInt32.Write( (int)this.Code, stream )
        + SSHString.Write( this.Message, Encoding.UTF8, stream )
        + SSHString.Write( this.LanguageTag, Encoding.ASCII, stream );
    }
  }
}
