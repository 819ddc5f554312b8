/*
 * Reads and writes a handle attribute request as the SFtpPayload base fields, the handle as an SSH
 * byte string and a four-byte flags word. There is no version branch in size, read or write.
 */
using System;
using System.IO;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Handle attribute request that always carries the four-byte flags word, whatever the version.
  /// </summary>
  public class GetHandleAttributesPayload : SFtpPayload
  {
    public const byte PacketType = 8;
    public byte[] Handle;
    public int Flags;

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
             + Core.SSHString.GetSize( this.Handle )
             + Core.SSHUInt32.Size );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      Core.SSHString.Read( stream, ref this.Handle, ref count );
      this.Flags = Core.SSHUInt32.Read( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      // C# evaluates the operands left to right, so the base fields, the handle and the flags
      // reach the stream in that order.
      return ( base.DoWrite( stream )
             + Core.SSHString.Write( this.Handle, stream )
             + Core.SSHUInt32.Write( this.Flags, stream ) );
    }
  }
}
