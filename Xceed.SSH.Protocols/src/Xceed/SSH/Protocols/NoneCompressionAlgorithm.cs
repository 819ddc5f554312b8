/*
 * The "none" compression choice; like its interface, it has no members.
 */
namespace Xceed.SSH.Protocols
{
    public class NoneCompressionAlgorithm : ISSHCompressionAlgorithm
    {
    }
}
