/*
 * Base for SFTP payloads that carry a request ID, which is read and written as a 4-byte unsigned
 * integer. It also offers a helper that returns the server's effective version, falling back to
 * version 6 when no session is given.
 */
using System.IO;
using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  public abstract class SFtpPayload : SFtpPayloadBase
  {
    public int RequestID;

    protected SFtpPayload() : base()
    {
    }

    protected override int DoGetCurrentSize()
    {
      return ( 0
        + base.DoGetCurrentSize() //Basic
        + sizeof( int ) ); //RequestID
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      this.RequestID = SSHUInt32.Read( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( 0
        + SSHUInt32.Write( this.RequestID, stream ) ); //RequestID
    }

    public static int GetEffectiveSFtpVersion( SFtp sftp )
    {
      int EffectiveVersion = Constants.SFtpVersion6;
      if( sftp != null )
      {
        EffectiveVersion = sftp.EffectiveServerVersion;
      }
      return EffectiveVersion;
    }
  }
}
