/*
 * Carries a read request in a fixed layout with no version branch. Size, read and write all handle
 * the SFtpPayload base fields, the handle, the offset and the length, in that order.
 */
using System.IO;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Read request: handle, 8-byte offset, 4-byte length.
  /// </summary>
  public class ReadFilePayload : SFtpPayload
  {
    public const byte PacketType = 5;
    public byte[] Handle;
    public long Offset;
    public int ReadLength;

    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    protected override int DoGetCurrentSize()
    {
      // Eight bytes for the offset and four for the length.
      return ( base.DoGetCurrentSize()
             + Core.SSHString.GetSize( this.Handle )
             + 8
             + Core.SSHUInt32.Size );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      Core.SSHString.Read( stream, ref this.Handle, ref count );
      // Offset is a 64-bit value, so offsets beyond 4 GiB can be expressed.
      this.Offset = Core.SSHUInt64.Read( stream, ref count );
      this.ReadLength = Core.SSHUInt32.Read( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      // The operands run left to right, so the write order matches the order DoRead uses.
      return ( base.DoWrite( stream )
             + Core.SSHString.Write( this.Handle, stream )
             + Core.SSHUInt64.Write( this.Offset, stream )
             + Core.SSHUInt32.Write( this.ReadLength, stream ) );
    }
  }
}
