namespace Xceed.SSH.Protocols
{
    public class NoneCompressionAlgorithm : ISSHCompressionAlgorithm
    {
        public string Name
        {
            get { return "none"; }
        }
    }
}
