/*
 * Carries the details of one disconnection to event handlers: the remote flag, the
 * SSHDisconnectReason, and a description with its language tag. All four are fixed at construction
 * and read through getters.
 */
using System;

using Xceed.SSH.Core;

namespace Xceed.SSH.Client
{
  public class DisconnectedEventArgs : EventArgs
  {
    private bool m_remote;
    private SSHDisconnectReason m_reason;
    private string m_description;
    private string m_languageTag;

    public DisconnectedEventArgs( bool remote, SSHDisconnectReason reason, string description, string languageTag )
    {
      // Stored as given; a null description or language tag is kept as null.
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
}
