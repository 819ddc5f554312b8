using System;
using System.Text;
using System.IO;
using Xceed.SSH.Core;
using System.Collections.Generic;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Used to initialize an SFTP subsystem
  /// </summary>
  public class VersionPayload : SFtpPayloadBase
  {
    //#define SSH_FXP_VERSION           2

    //INIT(id = INIT;)
    //  uint32	version
    //INIT(id = VERSION;)
    //  uint32	version
    //  <extension data>

    public const byte PacketType = 2;
    public override byte ID
    {
      get
      {
        return PacketType;
      }
    }

    public int Version;
    public List<string> Extensions;
    public List<byte[]> ExtensionData;

    public VersionPayload()
    {
      this.Extensions = new List<string>();
      this.ExtensionData = new List<byte[]>();
    }

    /// <summary>
    /// Only the version is counted. Extensions are never written, so they are left out of the size.
    /// </summary>
    protected override int DoGetCurrentSize()
    {
      return 0
        + base.DoGetCurrentSize()
        + sizeof( int ); // Version
    }

    /// <summary>
    /// This packet carries no RequestID, so base.DoRead is not called and the version is the first
    /// field.
    /// </summary>
    protected override void DoRead( Stream stream, ref int count )
    {
      //!!NOTE: RequestID always follows base.DoRead() but here it is not required

      this.Version = SSHUInt32.Read( stream, ref count );

      // The lists are cleared so that reading the same instance again does not add extensions to
      // the old ones.
      this.Extensions.Clear();
      this.ExtensionData.Clear();

      string extensionName;
      byte[] extensionData = null;

      try
      {
        // Each extension is a name string followed by a data string. The two lists stay
        // index-aligned, one entry per pair.
        while( SSHString.TryRead( stream, Encoding.ASCII, out extensionName, ref count ) )
        {
          this.Extensions.Add( extensionName );
          SSHString.Read( stream, ref extensionData, ref count );
          this.ExtensionData.Add( extensionData );
        }
      }
      catch( EndOfStreamException )
      {
        // if next extension is not available, the SSH_FXP_VERSION was sent without extensions.
        if( this.Extensions.Count == 0 )
        {
          // OpenSSH 2.1.1 does not send extensions and no other extensions are supported, so the version number has to be parse and servers downgraded
          if( this.Version == Constants.SFtpVersion3 )
          {
            // A version 3 reply with no extensions at all is treated as version 2.
            this.Version = Constants.SFtpVersion2;
          }
        }
      }
    }

    //it is never send by the client
    protected override int DoWrite( Stream stream )
    {
      return ( 0
        + SSHUInt32.Write( this.Version, stream ) ); //ClientVersion
    }
  }
}
