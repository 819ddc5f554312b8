namespace Xceed.SSH.Protocols
{
    public interface ISSHCompressionAlgorithm
    {
        string Name
        {
            get;
        }
    }
}
