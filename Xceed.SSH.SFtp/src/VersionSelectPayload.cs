/*
 * Builds the version-select extended request, which appends the chosen protocol version as a UTF-8
 * string after the extended-request fields handled by the base class.
 */
using Xceed.SSH.Core;
using System.IO;
using System.Text;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// Extended request Packet for protocol version selection
  /// </summary>
  public class VersionSelectPayload : ExtendedRequestBasePayload
  {
    //"version-select"v (NEW VERSION)
    //has following data:
    //  string	 protocol version {64}

    public string VersionFromList;

    public VersionSelectPayload()
      : base()
    {
      // Set in the constructor, so every instance goes out as a version-select request unless the
      // field is changed later.
      this.ExtendedRequest = "version-select";
    }

    protected override int DoGetCurrentSize()
    {
      return 0
        + base.DoGetCurrentSize()
        + SSHString.GetSize( this.VersionFromList, Encoding.UTF8 );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      base.DoRead( stream, ref count );
      this.VersionFromList = SSHString.Read( stream, Encoding.UTF8, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( 0
        + base.DoWrite( stream )
        + SSHString.Write( this.VersionFromList, Encoding.UTF8, stream ) );
    }
  }
}
