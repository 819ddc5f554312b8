namespace Xceed.SSH.Protocols
{
    public interface ISSHKeyExchangeAlgorithm
    {
        string Name
        {
            get;
        }
    }
}
