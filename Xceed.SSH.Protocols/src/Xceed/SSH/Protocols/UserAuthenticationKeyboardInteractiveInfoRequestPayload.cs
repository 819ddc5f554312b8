/*
 * Receive-only message 60 for keyboard-interactive login. It reads the name, instruction and
 * language tag, then a prompt count, then that many prompt and echo pairs into two parallel
 * arrays.
 */
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.Protocols
{
    /// <summary>
    /// SSH_MSG_USERAUTH_INFO_REQUEST (RFC 4256 section 3.2).
    /// </summary>
    public class UserAuthenticationKeyboardInteractiveInfoRequestPayload : SSHPacketPayload
    {
        public const byte PacketType = 60;
        public string Name;
        public string Instruction;
        public string LanguageTag;
        public int NumPrompts;
        public string[] Prompts;
        public bool[] Echoes;

        public override byte ID
        {
            get { return PacketType; }
        }

        protected override void DoRead( Stream stream, ref int count )
        {
            this.Name = SSHString.Read( stream, Encoding.UTF8, ref count );
            this.Instruction = SSHString.Read( stream, Encoding.UTF8, ref count );
            this.LanguageTag = SSHString.Read( stream, Encoding.ASCII, ref count );
            this.NumPrompts = SSHUInt32.Read( stream, ref count );
            // Both arrays get NumPrompts slots, so Prompts[i] and Echoes[i] describe the same
            // prompt; zero prompts leaves both arrays empty.
            this.Prompts = new string[ this.NumPrompts ];
            this.Echoes = new bool[ this.NumPrompts ];

            for( int i = 0; i < this.NumPrompts; i++ )
            {
                this.Prompts[ i ] = SSHString.Read( stream, Encoding.UTF8, ref count );
                // Echoes[i] tells whether the answer to that prompt may be shown as typed.
                this.Echoes[ i ] = SSHBool.Read( stream, ref count );
            }
        }

        protected override int DoWrite( Stream stream )
        {
            throw new System.NotSupportedException();
        }
    }
}
