/*
 * Asks for a file to be removed. After the base fields, the body is the Filename as a UTF-8 SSH
 * string, and size, read and write handle the same two parts in the same order.
 */
using System.IO;
using System.Text;

namespace Xceed.SSH.SFtp
{
  public class RemoveFilePayload : SFtpPayload
  {
    public const byte PacketType = 13;
    public string Filename;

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
             + Core.SSHString.GetSize( this.Filename, Encoding.UTF8 ) );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      this.Filename = Core.SSHString.Read( stream, Encoding.UTF8, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( base.DoWrite( stream )
             + Core.SSHString.Write( this.Filename, Encoding.UTF8, stream ) );
    }
  }
}
