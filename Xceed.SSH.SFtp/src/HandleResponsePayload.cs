/*
 * Returns a handle from the server. After the base fields, the body is the opaque Handle bytes as
 * one SSH string, and size, read and write cover exactly those parts in order.
 */
using System.IO;

namespace Xceed.SSH.SFtp
{
  public class HandleResponsePayload : SFtpPayload
  {
    public const byte PacketType = 102;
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
