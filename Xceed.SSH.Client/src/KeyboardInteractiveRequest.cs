/*
 * Holds one prompt of a keyboard-interactive exchange: its prompt text, an echo flag and the
 * response to send back, all of which can be set freely.
 */
namespace Xceed.SSH.Client
{
  public class KeyboardInteractiveRequest
  {
    private string m_prompt;
    private bool m_echo;
    private string m_response;

    /// <summary>
    /// The parameterless constructor leaves Prompt and Response null and Echo false until they are
    /// assigned.
    /// </summary>
    public KeyboardInteractiveRequest()
    {
    }

    public KeyboardInteractiveRequest( string prompt, bool echo, string response )
    {
      m_prompt = prompt;
      m_echo = echo;
      m_response = response;
    }

    public string Prompt
    {
      get
      {
        return m_prompt;
      }
      set
      {
        m_prompt = value;
      }
    }

    public bool Echo
    {
      get
      {
        return m_echo;
      }
      set
      {
        m_echo = value;
      }
    }

    public string Response
    {
      get
      {
        return m_response;
      }
      set
      {
        m_response = value;
      }
    }
  }
}
