namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// The data of an "exit-signal" channel request.
    /// </summary>
    public class SSHChannelExitSignal
    {
        public string SignalName;
        public bool CoreDumped;
        public string ErrorMessage;
        public string LanguageTag;
    }
}
