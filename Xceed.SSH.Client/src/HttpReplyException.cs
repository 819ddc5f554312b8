/*
 * An exception that keeps a proxy's failing HTTP reply and puts its code and reason phrase in the
 * message.
 */
using System;

namespace Xceed.SSH.Client
{
  /// <summary>
  /// A proxy reply other than 2xx.
  /// </summary>
  public class HttpReplyException : Exception
  {
    private HttpReply m_reply;

    public HttpReplyException( HttpReply reply )
      : base( string.Format( "The HTTP proxy replied {0} {1}.", reply.ReplyCode, reply.ReasonPhrase ) )
    {
      m_reply = reply;
    }

    public HttpReply Reply
    {
      get
      {
        return m_reply;
      }
    }
  }
}
