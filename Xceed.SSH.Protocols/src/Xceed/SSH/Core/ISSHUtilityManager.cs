/*
 * Exposes an EmptyBuffer byte array to the protocol code.
 */
namespace Xceed.SSH.Core
{
    public interface ISSHUtilityManager
    {
        byte[] EmptyBuffer
        {
            get;
        }
    }
}
