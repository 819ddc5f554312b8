/*
 * Sink for formatted trace text, written with or without a line end.
 */
namespace Xceed.SSH.Core
{
    public interface ISSHTraceWriter
    {
        void Write( string format, params object[] args );

        void WriteLine( string format, params object[] args );
    }
}
