/*
 * Requests directory entries for an open directory handle. After the base fields, the body is the
 * Handle as one SSH string, and size, read and write cover those parts in order.
 */
using System.IO;

namespace Xceed.SSH.SFtp
{
  public class ReadDirectoryPayload : SFtpPayload
  {
    public const byte PacketType = 12;
    public byte[] Handle;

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
             + Core.SSHString.GetSize( this.Handle ) );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      Core.SSHString.Read( stream, ref this.Handle, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( base.DoWrite( stream )
             + Core.SSHString.Write( this.Handle, stream ) );
    }
  }
}
