/*
 * An SSH exception whose message string.Format builds from format and args.
 */
using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  public class SFtpIOException : SSHException
  {
    public SFtpIOException( string format, params object[] args )
      : base( string.Format( format, args ) )
    {
    }
  }
}
