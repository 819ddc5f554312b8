using System;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace Xceed.SSH.Core
{
    /// <summary>
    /// A proxy that tunnels the SSH connection: the socket connects to Address, then Handshake
    /// asks the proxy for the SSH server.
    /// </summary>
    public abstract class ProxyClient
    {
        protected EndPoint AddressInternal;

        protected ProxyClient( string hostName, int port )
        {
            if( hostName == null )
                throw new ArgumentNullException( "hostName" );

            if( hostName.Length == 0 )
                throw new ArgumentException( "The hostName cannot be empty.", "hostName" );

            if( ( port < IPEndPoint.MinPort ) || ( port > IPEndPoint.MaxPort ) )
                throw new ArgumentOutOfRangeException( "port" );

            IPAddress address;

            if( IPAddress.TryParse( hostName, out address ) )
                this.AddressInternal = new IPEndPoint( address, port );
            else
                this.AddressInternal = new DnsEndPoint( hostName, port );
        }

        protected ProxyClient( IPEndPoint address )
        {
            if( address == null )
                throw new ArgumentNullException( "address" );

            if( ( address.AddressFamily != AddressFamily.InterNetwork ) && ( address.AddressFamily != AddressFamily.InterNetworkV6 ) )
                throw new ArgumentException( "The address must be an IPv4 or IPv6 address.", "address" );

            this.AddressInternal = address;
        }

        public EndPoint Address
        {
            get { return this.AddressInternal; }
        }

        /// <summary>
        /// Runs the proxy protocol on the connected stream; returns the bytes read past the proxy's
        /// reply, which belong to the SSH stream, or null.
        /// </summary>
        public abstract byte[] Handshake( Stream socketStream, string hostName, int port );
    }
}
