using System;
using System.IO;

using Xceed.SSH.Core;
using Xceed.SSH.Protocols;

namespace Xceed.SSH.Client
{
  /// <summary>
  /// Answers the prompts of a keyboard-interactive exchange by setting each request's Response.
  /// </summary>
  public delegate void KeyBoardInteractiveAuthenticationHandler( string userName, string name, string instruction, string languageTag, KeyboardInteractiveRequest[] requests );

  public delegate void InitializingSFtpReadStreamEventHandler( object sender, InitializingSFtpReadStreamEventArgs e );

  /// <summary>
  /// A new read stream, which handlers may tune (read-ahead sizes) before it is used.
  /// </summary>
  public class InitializingSFtpReadStreamEventArgs : EventArgs
  {
    private SFtpReadStream m_stream;
    private FileOptions m_fileOptions;

    public InitializingSFtpReadStreamEventArgs( SFtpReadStream stream, FileOptions fileOptions )
    {
      m_stream = stream;
      m_fileOptions = fileOptions;
    }

    public SFtpReadStream Stream
    {
      get
      {
        return m_stream;
      }
    }

    public FileOptions FileOptions
    {
      get
      {
        return m_fileOptions;
      }
    }
  }

  public class DisconnectedEventArgs : EventArgs
  {
    private bool m_remote;
    private SSHDisconnectReason m_reason;
    private string m_description;
    private string m_languageTag;

    public DisconnectedEventArgs( bool remote, SSHDisconnectReason reason, string description, string languageTag )
    {
      m_remote = remote;
      m_reason = reason;
      m_description = description;
      m_languageTag = languageTag;
    }

    public bool RemoteDisconnection
    {
      get
      {
        return m_remote;
      }
    }

    public SSHDisconnectReason DisconnectReason
    {
      get
      {
        return m_reason;
      }
    }

    public string Description
    {
      get
      {
        return m_description;
      }
    }

    public string LanguageTag
    {
      get
      {
        return m_languageTag;
      }
    }
  }

  /// <summary>
  /// The channel states as the SFTP layer sees them; SFTP packets go out only when Connected.
  /// </summary>
  public enum SFtpChannelState
  {
    Connected = SSHConnectionProtocolChannelState.Opened
  }

  public class SFtpIOException : SSHException
  {
    public SFtpIOException( string format, params object[] args )
      : base( string.Format( format, args ) )
    {
    }
  }

  /// <summary>
  /// The class of an HTTP proxy reply by its status code; Incomplete until its headers end.
  /// </summary>
  public enum HttpReplyType
  {
    Incomplete,
    Informational,
    Success,
    Redirection,
    ClientError,
    ServerError,
    Invalid
  }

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
