/*
 * Asks to open a directory for listing. After the base fields, the body is the Path as a UTF-8 SSH
 * string, and size, read and write handle the same two parts in order.
 */
using System.IO;
using System.Text;

namespace Xceed.SSH.SFtp
{
  public class OpenDirectoryPayload : SFtpPayload
  {
    public const byte PacketType = 11;
    public string Path;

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
             + Core.SSHString.GetSize( this.Path, Encoding.UTF8 ) );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      this.Path = Core.SSHString.Read( stream, Encoding.UTF8, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( base.DoWrite( stream )
             + Core.SSHString.Write( this.Path, Encoding.UTF8, stream ) );
    }
  }
}
