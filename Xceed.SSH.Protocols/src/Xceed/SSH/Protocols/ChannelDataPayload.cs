/*
 * SSH_MSG_CHANNEL_DATA (code 94), whose data string can be a window of Data. For example,
 * SetDataWindow(100, 50) on 1000 bytes writes length 50 and then Data[100..150), and the window
 * consumption is 50.
 */
using System.IO;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    public class ChannelDataPayload : ChannelDataPayloadBase
    {
        public const byte PacketType = 94;
        public byte[] Data;
        private int m_offset;
        /// <summary>
        /// A negative count means the whole of Data, starting at offset 0.
        /// </summary>
        private int m_count = -1;

        public override byte ID
        {
            get { return PacketType; }
        }

        public override int ComputeWindowDataConsumption()
        {
            return ( m_count < 0 ) ? this.Data.Length : m_count;
        }

        public override void SetDataWindow( int offset, int count )
        {
            // A negative count drops the offset too, so the next write starts at Data[0].
            m_offset = ( count < 0 ) ? 0 : offset;
            m_count = count;
        }

        protected override int DoGetCurrentSize()
        {
            return base.DoGetCurrentSize() + SSHString.GetSize( this.Data, this.ComputeWindowDataConsumption() );
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            base.DoRead( stream, ref count );
            SSHString.Read( stream, ref this.Data, ref count );
            // A received packet always covers all of its Data, so any earlier window is cleared.
            this.SetDataWindow( 0, -1 );
        }

        protected override int DoWrite( Stream stream )
        {
            return base.DoWrite( stream ) + SSHString.Write( this.Data, m_offset, this.ComputeWindowDataConsumption(), stream );
        }
    }
}
