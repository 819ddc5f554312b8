using System;
using System.IO;

namespace Xceed.SSH.Client
{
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
}
