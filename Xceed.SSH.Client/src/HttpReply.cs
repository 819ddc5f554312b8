using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Globalization;

using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  // Summary:
  //     Represent an HTTP reply.
  public class HttpReply
  {
    internal HttpReply()
    {
    }


    // Summary:
    //     Gets the content included in the reply.
    //
    // Returns:
    //     An array of System.Byte representing the content included in the reply.
    public byte[] Content
    {
      get
      {
        return m_content;
      }
    }


    // Summary:
    //     Gets the content length included in the reply.
    //
    // Returns:
    //     A System.Int32 representing the content length in bytes included in the
    //     reply.
    public int ContentLength
    {
      get
      {
        return m_contentLength;
      }
    }


    // Summary:
    //     Gets the content type included in the reply.
    //
    // Returns:
    //     A System.String representing the content type included in the reply.
    public string ContentType
    {
      get
      {
        return m_contentType;
      }
    }


    // Summary:
    //     Gets a collection containing the lines of the reply.
    //
    // Returns:
    //     A System.Collections.Generic.IList`1 containing the lines of the reply.
    public IList<string> Lines
    {
      get
      {
        return m_lines.AsReadOnly();
      }
    }


    // Summary:
    //     Gets the reply reason phrase.
    //
    // Returns:
    //     A System.String representing the reply reason phrase.
    public string ReasonPhrase
    {
      get
      {
        return m_reasonPhrase;
      }
    }


    // Summary:
    //     Gets the reply code.
    //
    // Returns:
    //     A System.Int32 representing the reply code.
    public int ReplyCode
    {
      get
      {
        return m_replyCode;
      }
    }

    // Summary:
    //     Gets the reply type.
    //
    // Returns:
    //     A Xceed.SSH.Client.HttpReplyType representing the reply type.
    public HttpReplyType Type
    {
      get
      {
        return m_type;
      }
    }


    // Summary:
    //     Returns a System.String representing the current object.
    //
    // Returns:
    //     A System.String representing the current object.
    public override string ToString()
    {
      // This returns the ToString of the StringList, not the reply text.
      return m_lines.ToString();
    }


    internal void AddContent( byte[] content, int offset, int count )
    {
      int originalContentLength = 0;
      if( m_content != null )
      {
        originalContentLength = m_content.Length;
      }

      byte[] newContent = new byte[ originalContentLength + count ];

      if( originalContentLength > 0 )
      {
        Buffer.BlockCopy( m_content, 0, newContent, 0, originalContentLength );
      }

      if( count > 0 )
      {
        Buffer.BlockCopy( content, offset, newContent, originalContentLength, count );
      }

      // The content is copied once more into a new array, so the array held by the reply never
      // aliases the buffer passed in.
      m_content = new byte[ newContent.Length ];
      newContent.CopyTo( m_content, 0 );
    }

    /// <summary>
    /// Each header line is tested in turn against the status line, Content-Type and Content-Length.
    /// Every pattern is matched only until it succeeds once. Unknown headers are simply stored.
    /// </summary>
    internal void AddLine( string line )
    {
      bool lineHandled = false;

      // Lines cannot be added once the blank line has fixed the type.
      CheckType( HttpReplyType.Incomplete );

      {
        if( !lineHandled )
        {
          if( ( m_replyExpressionMatch == null ) || ( !m_replyExpressionMatch.Success ) )
          {
            m_replyExpressionMatch = mg_replyExpressionRegex.Match( line );

            if( m_replyExpressionMatch.Success )
            {
              Group replyCodeMatch = m_replyExpressionMatch.Groups[ "ReplyCode" ];
              Group reasonPhraseMatch = m_replyExpressionMatch.Groups[ "ReasonPhrase" ];

              try
              {
                if( replyCodeMatch.Success )
                {
                  // A reply code too large for Int32 is ignored, leaving 0. SetType then
                  // classifies that as Invalid.
                  m_replyCode = Int32.Parse( replyCodeMatch.Value, NumberStyles.None, CultureInfo.InvariantCulture );
                }

                if( reasonPhraseMatch.Success )
                {
                  m_reasonPhrase = reasonPhraseMatch.Value;
                }
              }
              catch
              {
              }

              lineHandled = true;
            }
            else if( m_lines.Count == 0 )
            {
              throw new SSHProxyClientException( "The reply does not seem to be an HTTP reply." );
            }
          }
        }
      }

      {
        if( !lineHandled )
        {
          if( ( m_contentTypeMatch == null ) || ( !m_contentTypeMatch.Success ) )
          {
            m_contentTypeMatch = mg_contentTypeRegex.Match( line );

            if( m_contentTypeMatch.Success )
            {
              Group contentTypeMatch = m_contentTypeMatch.Groups[ "ContentType" ];

              if( contentTypeMatch.Success )
              {
                m_contentType = contentTypeMatch.Value;
              }

              lineHandled = true;
            }
          }
        }
      }

      {
        if( !lineHandled )
        {
          if( ( m_contentLengthMatch == null ) || ( !m_contentLengthMatch.Success ) )
          {
            m_contentLengthMatch = mg_contentLengthRegex.Match( line );

            if( m_contentLengthMatch.Success )
            {
              Group contentLengthMatch = m_contentLengthMatch.Groups[ "ContentLength" ];

              if( contentLengthMatch.Success )
              {
                try
                {
                  // Signs are rejected; spaces around the number, as in "Content-Length:  12 ",
                  // are allowed.
                  m_contentLength = Int32.Parse( contentLengthMatch.Value, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite, CultureInfo.InvariantCulture );
                }
                catch
                {
                }
              }

              lineHandled = true;
            }
          }
        }
      }

      m_lines.AddOne( line );

      // The blank line after the headers completes the reply and fixes its type from the status
      // code.
      if( line.Length == 0 )
      {
        this.SetType();
      }
    }

    private void CheckType( HttpReplyType expectedType )
    {
      if( m_type != expectedType )
        throw new SSHProxyClientException( "This HttpReply's type is not as expected for this operation." );
    }

    private void SetType()
    {
      CheckType( HttpReplyType.Incomplete );

      // Classifies by the hundreds digit of the status code. Codes outside 100 to 599 are Invalid.
      if( ( m_replyCode >= 500 ) && ( m_replyCode <= 599 ) )
      {
        m_type = HttpReplyType.ServerError;
      }
      else if( ( m_replyCode >= 400 ) && ( m_replyCode <= 499 ) )
      {
        m_type = HttpReplyType.ClientError;
      }
      else if( ( m_replyCode >= 300 ) && ( m_replyCode <= 399 ) )
      {
        m_type = HttpReplyType.Redirection;
      }
      else if( ( m_replyCode >= 200 ) && ( m_replyCode <= 299 ) )
      {
        m_type = HttpReplyType.Success;
      }
      else if( ( m_replyCode >= 100 ) && ( m_replyCode <= 199 ) )
      {
        m_type = HttpReplyType.Informational;
      }
      else
      {
        m_type = HttpReplyType.Invalid;
      }
    }

    private StringList m_lines = new StringList();
    private int m_replyCode;
    private string m_reasonPhrase = string.Empty;
    private HttpReplyType m_type;
    private byte[] m_content;
    private int m_contentLength;
    private string m_contentType = string.Empty;

    /// <summary>
    /// Status line pattern, for example "HTTP/1.1 200 Connection established": version, a numeric
    /// code, then the reason phrase.
    /// </summary>
    private const string ReplyExpression = @"(?i-msnx:HTTP)/(?<HttpVer>\d+[.]\d+)\s(?<ReplyCode>\d+)\s(?<ReasonPhrase>.+)";
    private Match m_replyExpressionMatch;
    private static Regex mg_replyExpressionRegex = new Regex( ReplyExpression, RegexOptions.IgnoreCase | RegexOptions.Compiled );

    private const string ContentTypeExpression = @"^Content-Type:\s(?<ContentType>.+)";
    private Match m_contentTypeMatch;
    private static Regex mg_contentTypeRegex = new Regex( ContentTypeExpression, RegexOptions.IgnoreCase | RegexOptions.Compiled );

    private const string ContentLengthExpression = @"^Content-Length:\s(?<ContentLength>.+)";
    private Match m_contentLengthMatch;
    private static Regex mg_contentLengthRegex = new Regex( ContentLengthExpression, RegexOptions.IgnoreCase | RegexOptions.Compiled );
  }
}
