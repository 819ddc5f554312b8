/*
 * Base for extension requests. After the base fields it writes the request name as a UTF-8 SSH
 * string. Derived types that call these base methods first get the name ahead of their own fields.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  public abstract class ExtendedRequestBasePayload : SFtpPayload
  {
    public const byte PacketType = 200;
    public string ExtendedRequest;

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
             + SSHString.GetSize( this.ExtendedRequest, Encoding.UTF8 ) );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );
      this.ExtendedRequest = SSHString.Read( stream, Encoding.UTF8, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( base.DoWrite( stream )
             + SSHString.Write( this.ExtendedRequest, Encoding.UTF8, stream ) );
    }
  }
}
