namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// The data of an "exit-status" channel request (RFC 4254 section 6.10).
    /// </summary>
    public class SSHChannelExitStatus
    {
        public int ExitStatus;
    }
}
