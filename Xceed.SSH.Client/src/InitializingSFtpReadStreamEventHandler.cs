/*
 * Signature of the handlers that get each new SFtp read stream.
 */
namespace Xceed.SSH.Client
{
  public delegate void InitializingSFtpReadStreamEventHandler( object sender, InitializingSFtpReadStreamEventArgs e );
}
