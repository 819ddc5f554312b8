namespace Xceed.SSH.Core
{
    public interface ISSHKeyExchangeProvider
    {
        /// <summary>
        /// Runs one key exchange; the argument is the server's KEXINIT when the server started it,
        /// null when the client starts it.
        /// </summary>
        void KeyExchange( SSHPacketPayload serverKeyExchangeInitialization );
    }
}
