/*
 * Holds one named extension: an ASCII name followed by opaque data bytes, each as an SSH string.
 * It adds no base fields, so its size is just the two strings. The static GetSize asks the
 * instance for its current size.
 */
using System.IO;
using System.Text;
using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  public class ExtensionPair : SSHPayload
  {
    public string ExtensionName;
    public byte[] ExtensionData;

    public ExtensionPair()
    {
    }

    public static int GetSize( ExtensionPair extensionPair )
    {
      return extensionPair.GetCurrentSize();
    }

    protected override int DoGetCurrentSize()
    {
      return ( 0
             + SSHString.GetSize( this.ExtensionName, Encoding.ASCII )
             + SSHString.GetSize( this.ExtensionData ) );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      this.ExtensionName = SSHString.Read( stream, Encoding.ASCII, ref count );
      SSHString.Read( stream, ref this.ExtensionData, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      return ( 0
             + SSHString.Write( this.ExtensionName, Encoding.ASCII, stream )
             + SSHString.Write( this.ExtensionData, stream ) );
    }
  }
}
