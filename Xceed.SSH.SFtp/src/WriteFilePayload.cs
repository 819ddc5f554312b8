/*
 * Encodes and decodes the SFTP write request: the request ID, the file handle, a 64-bit file
 * offset, and a data string taken from a slice of Data.
 */
using System.IO;
using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Write data to an open file
  /// </summary>
  public class WriteFilePayload : SFtpPayload
  {
    //#define SSH_FXP_WRITE			 6

    //   WRITE(id = REQUEST;)
    //     string   handle
    //     uint64 file   offset
    //     string   data

    public const byte PacketType = 6;
    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    public byte[] Handle;
    public long Offset;
    public byte[] Data;
    /// <summary>
    /// DataOffset and DataCount select the slice of Data that is sized and written; for example, a
    /// 1000-byte buffer with offset 200 and count 300 sends only 300 bytes.
    /// </summary>
    public int DataOffset;
    public int DataCount;

    public const int BaseSize = 13;

    protected override int DoGetCurrentSize()
    {
      return ( 0
        + base.DoGetCurrentSize()
        + SSHString.GetSize( this.Handle )
        + sizeof( long ) //Offset
        + SSHString.GetSize( this.Data, DataCount ) );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );

      SSHString.Read( stream, ref this.Handle, ref count );
      this.Offset = SSHUInt64.Read( stream, ref count );
      // Reading fills Data with the whole received string and leaves DataOffset and DataCount
      // unchanged.
      SSHString.Read( stream, ref this.Data, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( 0
        + base.DoWrite( stream )
        + SSHString.Write( this.Handle, stream )
        + SSHUInt64.Write( this.Offset, stream )
        + SSHString.Write( this.Data, DataOffset, DataCount, stream ) );
    }
  }
}
