/*
 * Marker interface for compression algorithms; it declares no members.
 */
namespace Xceed.SSH.Protocols
{
    public interface ISSHCompressionAlgorithm
    {
    }
}
