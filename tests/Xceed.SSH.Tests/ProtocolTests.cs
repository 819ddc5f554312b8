/*
 * Exercises algorithm negotiation and channel flow control without a server. LoopbackIOProvider
 * joins the two ends of an anonymous pipe, so whatever the connection writes, it reads back. The
 * channel test sends through one packet manager on a background task and receives on the test
 * thread. It releases the second part of the data by widening the remote window.
 */
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Threading.Tasks;
using Xceed.SSH.Core;
using Xceed.SSH.Protocols;
using Xunit;

namespace Xceed.SSH.Tests
{
  /// <summary>
  /// The transport and channel rules that run without a server: packets go through a pipe back
  /// to the same connection.
  /// </summary>
  public class ProtocolTests
  {
    private class LoopbackIOProvider : ISSHIOProvider
    {
      private AnonymousPipeServerStream m_output = new AnonymousPipeServerStream( PipeDirection.Out );
      private AnonymousPipeClientStream m_input;

      public LoopbackIOProvider()
      {
        // The client end is built from the server end's handle, so bytes written to m_output come
        // out of m_input.
        m_input = new AnonymousPipeClientStream( PipeDirection.In, m_output.ClientSafePipeHandle );
      }

      public void DoConnect( SSHConnectionManager connectionManager ) { }
      /// <summary>
      /// Disposing the write end closes the pipe, so a read on the input end sees the end of the
      /// stream.
      /// </summary>
      public void DoDisconnect() { m_output.Dispose(); }
      public Stream InputStream { get { return m_input; } }
      public Stream OutputStream { get { return m_output; } }
    }

    /// <summary>
    /// A connection that reads what it sends, past the identification exchange.
    /// </summary>
    private static void Loopback( out SSHConnectionManager connectionManager )
    {
      connectionManager = new SSHConnectionManager( new LoopbackIOProvider(), new SSHProtocolProvider(), new SSHUtilityManager() );
      connectionManager.ProtocolManager.LayerProtocol<SSHTransportLayerProtocol>( null, false ).Connect( connectionManager );
    }

    [Fact]
    public void NegotiationTakesTheFirstClientAlgorithmThatTheServerLists()
    {
      // The client's order decides: the server does not list "a", and "b" wins over the server's
      // own first entry "c".
      Assert.Equal( "b", SSHTransportLayerProtocol.Negotiate( new string[] { "a", "b", "c" }, new string[] { "c", "b" }, "MAC" ) );
      // A list with no common name throws SSHKeyExchangeException.
      Assert.Throws<SSHKeyExchangeException>( () => SSHTransportLayerProtocol.Negotiate( new string[] { "a" }, new string[] { "b" }, "MAC" ) );
    }

    [Fact]
    public async Task ChannelSplitsDataLargerThanTheRemoteWindow()
    {
      SSHConnectionManager connectionManager;
      Loopback( out connectionManager );
      SSHPacketIOManager packetIOManager = connectionManager.PacketIOManager;
      // Registering the type lets ReceivePayload decode channel data packets as
      // ChannelDataPayload.
      packetIOManager.AddPacketPayloadType<ChannelDataPayload>( ChannelDataPayload.PacketType );
      packetIOManager.AllowSends();

      // The channel's own connection manager has no IO provider; its data leaves through the
      // packetIOManager passed to SendPayload.
      SSHConnectionManager channelManager = new SSHConnectionManager( null, new SSHProtocolProvider(), new SSHUtilityManager() );
      // Recipient 7 matches the payload, and the asserts below treat 3000 as the starting remote
      // window.
      SSHConnectionProtocolChannel channel = new SSHConnectionProtocolChannel( new SSHConnectionProtocol( channelManager, null ), 0, 7, 3000, 1 << 20, 1 << 20 );
      ChannelDataPayload payload = new ChannelDataPayload();
      payload.RecipientChannel = 7;
      payload.Data = Enumerable.Range( 0, 10000 ).Select( i => ( byte )i ).ToArray();

      try
      {
        // SendPayload runs on another task because it waits once the window is spent, while this
        // thread reads what it sent.
        Task send = Task.Run( () => channel.SendPayload( packetIOManager, payload, false ) );
        ChannelDataPayload first = packetIOManager.ReceivePayload<ChannelDataPayload>();

        // The window is used up: the rest waits for the server's adjustment.
        Assert.Equal( 3000, first.Data.Length );
        // After 200 ms the send is still pending, since it is blocked on the spent window.
        Assert.NotSame( send, await Task.WhenAny( send, Task.Delay( 200 ) ) );
        channel.AddToRemoteWindow( 100000 );

        // With the window now at 100000, the remaining 7000 bytes arrive as one payload.
        ChannelDataPayload rest = packetIOManager.ReceivePayload<ChannelDataPayload>();
        await send;

        Assert.Equal( payload.Data, first.Data.Concat( rest.Data ) );
        // Trace: 3000 minus the 3000 first sent, plus 100000, minus the 7000 sent after gives
        // 93000.
        Assert.Equal( 100000 + 3000 - 10000, channel.CurrentRemoteWindowSize );
      }
      finally
      {
        // Stops the packet manager first, then closes the pipe's write end.
        packetIOManager.DoDisconnect();
        connectionManager.IOProvider.DoDisconnect();
      }
    }
  }
}
