/*
 * Marker interface for key exchange algorithms; it declares no members.
 */
namespace Xceed.SSH.Protocols
{
    public interface ISSHKeyExchangeAlgorithm
    {
    }
}
