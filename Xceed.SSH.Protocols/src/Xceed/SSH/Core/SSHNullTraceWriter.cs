namespace Xceed.SSH.Core
{
    /// <summary>
    /// The traces' sink by default: it drops them.
    /// </summary>
    public class SSHNullTraceWriter : ISSHTraceWriter
    {
        public void Write( string format, params object[] args )
        {
        }

        public void WriteLine( string format, params object[] args )
        {
        }
    }
}
