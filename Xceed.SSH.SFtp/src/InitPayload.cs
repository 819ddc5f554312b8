/*
 * Starts the protocol exchange by carrying a single 32-bit Version value. Its read and write touch
 * only that field and do not call the SFtpPayloadBase methods.
 */
using System;
using System.IO;

namespace Xceed.SSH.SFtp
{
  public class InitPayload : SFtpPayloadBase
  {
    public const byte PacketType = 1;
    public int Version;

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
             + Core.SSHUInt32.Size );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      this.Version = Core.SSHUInt32.Read( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return Core.SSHUInt32.Write( this.Version, stream );
    }
  }
}
