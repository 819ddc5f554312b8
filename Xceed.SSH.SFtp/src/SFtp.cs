/*
 * Runs an SFTP client session over an SSH packet manager: it negotiates the protocol version, then
 * turns each file operation into a request payload and waits for the reply that carries the same
 * request ID. Connect registers the reply payload types, sends the client version, reads the
 * server version and may re-select v6 through the server's 'versions' extension. It keeps the
 * packet manager only when negotiation succeeds. Every later call needs that manager, the ID
 * generator and the trace writer that Connect stores. Reads and writes can be split into a send
 * step and a receive step, or used through Begin/End pairs, so several requests can be in flight
 * at once. Replies are picked out by request ID through MatchRequestID.
 */
using System;
using System.Collections.Generic;
using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
   public class SFtp
   {
      /// <summary>
      /// Set only at the very end of a successful Connect and cleared by Disconnect; its null state
      /// is what Connected reports, and every request method dereferences it without a check.
      /// </summary>
      protected SSHPacketIOManager PacketIOManagerInternal;
      /// <summary>
      /// Taken from the packet manager's connection in Connect; every method traces through it, so
      /// nothing works before Connect has run.
      /// </summary>
      protected ISSHTraceWriter TraceWriterInternal;
      /// <summary>
      /// The init payload sent to the server; its Version is overwritten with v6 after a successful
      /// re-negotiation.
      /// </summary>
      protected InitPayload ClientVersionInternal;
      /// <summary>
      /// The server's version reply, kept as received except that its Version is forced to v6 after
      /// a successful re-negotiation.
      /// </summary>
      protected VersionPayload ServerVersionInternal;
      /// <summary>
      /// Lazy cache for EffectiveServerVersion; -1 means not yet computed.
      /// </summary>
      protected int EffectiveServerVersionInternal;
      /// <summary>
      /// Shared empty array returned by ReceiveReadFileResponse at end of file, so callers see a
      /// zero-length read instead of null.
      /// </summary>
      protected byte[] EmptyBufferInternal;
      /// <summary>
      /// Supplies the RequestID of every outgoing request; replies are matched back to their
      /// request by this value.
      /// </summary>
      protected ISSHSequenceNumberGenerator RequestIDGeneratorInternal;

      /// <summary>
      /// A new instance is not connected and has no cached server version until Connect succeeds.
      /// </summary>
      public SFtp()
      {
         // -1 marks the cache as empty so the first read of EffectiveServerVersion copies the
         // server's version.
         EffectiveServerVersionInternal = -1;
      }

      /// <summary>
      /// True only after Connect has completed without throwing and before Disconnect, because the
      /// packet manager is stored as Connect's last step.
      /// </summary>
      public bool Connected
      {
         get
         {
            return ( PacketIOManagerInternal != null );
         }
      }

      public SSHPacketIOManager PacketIOManager
      {
         get
         {
            return PacketIOManagerInternal;
         }
      }

      public InitPayload ClientVersion
      {
         get
         {
            return ClientVersionInternal;
         }
      }

      public VersionPayload ServerVersion
      {
         get
         {
            return ServerVersionInternal;
         }
      }

      /// <summary>
      /// Computed on first read after a server version exists and then cached; Disconnect resets
      /// the cache to -1. Before Connect has received a version it returns -1.
      /// </summary>
      public int EffectiveServerVersion
      {
         get
         {
            // Both conditions are needed: a cached value is never recomputed, and with no server
            // version yet the -1 is returned unchanged.
            if( ( EffectiveServerVersionInternal < 0 ) && ( ServerVersionInternal != null ) )
            {
               EffectiveServerVersionInternal = ServerVersionInternal.Version;
            }

            return EffectiveServerVersionInternal;
         }
      }


      //*************************************************************************
      // Public Methods

      public void Connect(
         int sftpVersion,
         SSHPacketIOManager packetIOManager,
         ISSHSequenceNumberGenerator sequenceNumberGenerator )
      {
         // These references are captured before any traffic, because the trace writer and ID
         // generator are used from here on.
         RequestIDGeneratorInternal = sequenceNumberGenerator;

         TraceWriterInternal = packetIOManager.ConnectionManager.TraceWriter;
         EmptyBufferInternal = packetIOManager.ConnectionManager.UtilityManager.EmptyBuffer;

         // Register the response payload types.
         packetIOManager.AddPacketPayloadType<InitPayload>( (byte)SFtpConstants.SFtpPayloadTypes.SSH_FXP_INIT );
         // The reply types are registered before the init is sent, so that the version reply and
         // every later reply can be received as their typed payload classes.
         packetIOManager.AddPacketPayloadType<VersionPayload>( (byte)SFtpConstants.SFtpPayloadTypes.SSH_FXP_VERSION );
         packetIOManager.AddPacketPayloadType<StatusResponsePayload>( (byte)SFtpConstants.SFtpPayloadTypes.SSH_FXP_STATUS );
         packetIOManager.AddPacketPayloadType<HandleResponsePayload>( (byte)SFtpConstants.SFtpPayloadTypes.SSH_FXP_HANDLE );
         packetIOManager.AddPacketPayloadType<DataResponsePayload>( (byte)SFtpConstants.SFtpPayloadTypes.SSH_FXP_DATA );
         packetIOManager.AddPacketPayloadType<NameResponsePayload>( (byte)SFtpConstants.SFtpPayloadTypes.SSH_FXP_NAME );
         packetIOManager.AddPacketPayloadType<AttrsResponsePayload>( (byte)SFtpConstants.SFtpPayloadTypes.SSH_FXP_ATTRS );


         // The client version sent in the init. A requested version of 0 means "let the client
         // choose": it is replaced below by v3 and re-negotiation is attempted.
         ClientVersionInternal = new InitPayload();
         ClientVersionInternal.Version = sftpVersion;

         bool wantsReNegotiation;

         // Assignment inside the condition: wantsReNegotiation becomes true only when sftpVersion
         // is 0. For example, Connect(0, ...) sends an init for v3 and tries to reach v6, while
         // Connect(6, ...) sends v6 and does not re-negotiate.
         if( wantsReNegotiation = ( sftpVersion == 0 ) )
         {
            ClientVersionInternal.Version = (int)SFtpConstants.ProtocolVersion.v3;
         }

         TraceWriterInternal.WriteLine( "SFtp.Connect(): Client requests version '{0}' of SFtp {1}", ClientVersionInternal.Version, wantsReNegotiation ? "with an aim to re-negotiate, if possible" : "" );

         // The init must go out before the version reply is awaited; the receive below blocks for
         // that reply.
         packetIOManager.SendPayload( ClientVersionInternal );


         // Retrieve the server's version supported.
         VersionPayload serverVersion = packetIOManager.ReceivePayload<VersionPayload>();
         // Stored before any check, so ServerVersion is readable even if Connect later throws for
         // an unsupported version.
         ServerVersionInternal = serverVersion;

         TraceWriterInternal.Write( "SFtp.Connect(): Client requested version '{1}'. SFtp server specified version '{0}' of the SFtp protocol.", serverVersion.Version, ClientVersionInternal.Version );


         // Extensions and ExtensionData are read as parallel lists: the index found in Extensions
         // selects the matching entry in ExtensionData.
         int extensionCount = serverVersion.Extensions.Count;

         if( extensionCount > 0 )
         {
            TraceWriterInternal.WriteLine( " Server extensions:" );
            for( int i = 0; i < extensionCount; i++ )
            {
               TraceWriterInternal.WriteLine( "  - {0}", serverVersion.Extensions[ i ] );
            }
         }
         else
         {
            TraceWriterInternal.WriteLine( " No server extensions received." );
         }


         // Only a caller that passed 0 gets re-negotiation; any explicit version is used as sent.
         if( wantsReNegotiation )
         {
            // if-found, No matter the value, the server supports version re-negotiation...
            int extIdx = serverVersion.Extensions.FindIndex( item => ( StringComparer.OrdinalIgnoreCase.Compare( item, SFtpConstants.ExtensionNames.VERSIONS ) == 0 ) );

            // The extension is matched by name, case-insensitively. Its data is what matters, not
            // whether it is present with a given value.
            if( extIdx >= 0 )
            {
               VersionSelectPayload versionSelect = new VersionSelectPayload();
               // The data of the 'versions' extension is read as ASCII text holding a
               // comma-separated list of version names.
               byte[] versionsData = serverVersion.ExtensionData[ extIdx ];

               TraceWriterInternal.WriteLine( "SFtp.Connect(): 'versions' extension found. {0} bytes", versionsData.Length );

               string serverVersions = System.Text.Encoding.ASCII.GetString( versionsData );
               TraceWriterInternal.WriteLine( "SFtp.Connect(): server supports versions {0}", serverVersions );

               // Will re-negotiate.
               string[] serverSupportedVersions = serverVersions.Split( new char[] { ',' } );

               // Policy decision: We will try to use v6.
               //
               Predicate<string> findV6 = ( item ) => ( StringComparer.OrdinalIgnoreCase.Compare( item, versionSelect.VersionFromList ) == 0 );

               versionSelect.VersionFromList = SFtpConstants.ProtocolVersionAsStrings.v6;

               // Array.Find returns null when no entry matches. A null VersionFromList then means
               // the server does not list v6, and the else branch traces that re-negotiation is
               // not possible.
               versionSelect.VersionFromList = Array.Find( serverSupportedVersions, findV6 );


               if( versionSelect.VersionFromList != null )
               {
                  TraceWriterInternal.WriteLine( "SFtp.Connect(): re-negotiating to version {0}", versionSelect.VersionFromList );

                  // The version-select request is sent only when the server's list contains v6, so
                  // the server is never asked for a version it did not announce.
                  packetIOManager.SendPayload( versionSelect );

                  //    Upon receiving this packet, the server MUST verify that the requested version is one of
                  //    the versions it supports. If the selected version is not supported, the server MUST send a
                  //    SSH_FXP_STATUS response with an error SSH_FX_BAD_MESSAGE.  Other error
                  //    conditions are possible according to the error conditions of the original
                  //    command sent by the client after the protocol version selection.  If the
                  //    original request was succesfull in the client-requested version, this packet
                  //    SHOULD be answered with a SSH_FXP_STATUS response with error code
                  //    SSH_FX_OK.

                  StatusResponsePayload status = packetIOManager.ReceivePayload<StatusResponsePayload>();

                  // Both versions are updated only on an SSH_FX_OK status. Any other status, or a
                  // null reply, leaves them at v3 and the server's original value, and the version
                  // check below then decides whether to go on.
                  if( ( status != null ) && ( status.Code == SFtpConstants.StatusResponse.SSH_FX_OK ) )
                  {
                     TraceWriterInternal.WriteLine( "SFtp.Connect(): re-negotiation successful. Version {0} is now in effect", versionSelect.VersionFromList );

                     // For sanity, we want the usual V3 versions fields to reflect the new negotiated version..
                     ClientVersionInternal.Version = (int)SFtpConstants.ProtocolVersion.v6;
                     // serverVersion and ServerVersionInternal are the same object, so this write
                     // is also what negotiatedVersion reads below.
                     ServerVersionInternal.Version = (int)SFtpConstants.ProtocolVersion.v6;
                  }
               }
               else
               {
                  TraceWriterInternal.WriteLine( "SFtp.Connect(): can't re-negotiate" );
               }
            }
            else
            {
               TraceWriterInternal.WriteLine( "SFtp.Connect(): server doesn't support version re-negotiation." );

               // not a fatal. We may have receive a v3 and not be able to negotiate, so will not create an exception here. Will create exception below...
            }
         }


         // For example, with client v3 and a server reply of 6 that was re-negotiated, both sides
         // now hold 6 and the first branch is taken. Without re-negotiation, client 6 and server 3
         // reach the second branch, and client 3 with server 4 throws.
         int negotiatedVersion = serverVersion.Version;

         if( negotiatedVersion == ClientVersionInternal.Version ) // as is, or as re-negotiated...
         {
            TraceWriterInternal.WriteLine( "SFtp.Connect(): Client and server agree on using version '{0}' of the SFtp protocol.", negotiatedVersion );
         }
         // Implementation limitation: we only suppoprt SFtp V3 and V6
         else if( ( negotiatedVersion == (int)SFtpConstants.ProtocolVersion.v3 ) || ( negotiatedVersion == (int)SFtpConstants.ProtocolVersion.v6 ) )
         {
            TraceWriterInternal.WriteLine( "SFtp.Connect(): Client agrees to use version '{0}' of the SFtp protocol.", negotiatedVersion );
         }
         else
         {
            // In any other case, its because SFtp version is not supported.
            throw new UnsupportedSFtpVersionException( ClientVersionInternal.Version, negotiatedVersion );
         }


         // We made it through, initialize the members.
         PacketIOManagerInternal = packetIOManager;
      }

      /// <summary>
      /// Only the packet manager reference and the version cache are cleared. The client and server
      /// version payloads and the other captured references stay as they were.
      /// </summary>
      public void Disconnect()
      {
         PacketIOManagerInternal = null;
         EffectiveServerVersionInternal = -1;
      }

      #region CanonicalizePath ( SSH_FXP_REALPATH )
      /// <summary>
      /// Sends a REALPATH request and returns the raw reply, which is either a name reply or a
      /// status reply. The caller must test which one it got. A null control byte is passed on as
      /// null in the request.
      /// </summary>
      public SSHPacketPayload GetRealPath( string path, SFtpConstants.RealPathControl? realPathControl, params string[] composePath )
      {
         RealPathPayload request = new RealPathPayload();
         // Each request takes its ID from the generator, and the reply is found by matching that
         // same ID.
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.OriginalPath = path;
         request.ControlByte = realPathControl;
         request.ComposePaths.AddRange( composePath );

         TraceWriterInternal.WriteLine( "SFtp.GetRealPath() '{0}', ControlByte: '{1}' ComposePaths: '{2}'", request.OriginalPath, request.ControlByte, SSHNameList.ToString( request.ComposePaths ) );

         PacketIOManagerInternal.SendPayload( request );

         // Only name and status replies are accepted for this request ID. The other overloads tell
         // them apart with an 'as' cast.
         return ( ReceiveRequestPayload( request.RequestID, typeof( NameResponsePayload ), typeof( StatusResponsePayload ) ) );
      }

      /// <summary>
      /// Throwing form: a status reply becomes an SFtpStatusResponseException that is thrown, and
      /// attributes are always fetched.
      /// </summary>
      public string GetRealPath( string path, SFtpConstants.RealPathControl? realPathControl, out Attrs attributes, params string[] composePath )
      {
         SSHPacketPayload reply;
         SFtpStatusResponseException exception;

         return ( this.GetRealPath( path, realPathControl, throwException: true, getAttributes: true, reply: out reply, attributes: out attributes, exception: out exception, composePath: composePath ) );
      }

      /// <summary>
      /// Non-throwing form: a status reply comes back through the exception out parameter, with a
      /// null path and null attributes.
      /// </summary>
      public string GetRealPath( string path, SFtpConstants.RealPathControl? realPathControl, out Attrs attributes, out SFtpStatusResponseException exception, params string[] composePath )
      {
         SSHPacketPayload reply;

         return ( this.GetRealPath( path, realPathControl, throwException: false, getAttributes: true, reply: out reply, attributes: out attributes, exception: out exception, composePath: composePath ) );
      }

      /// <summary>
      /// Returns the first name in the reply and fills attributes from it. When getAttributes is
      /// set and the server is below v6, those attributes are replaced by a separate stat of the
      /// resolved path. That costs one more round trip and can give null if the stat finds nothing.
      /// </summary>
      public string GetRealPath( string path, SFtpConstants.RealPathControl? realPathControl, bool throwException, bool getAttributes, out SSHPacketPayload reply, out Attrs attributes, out SFtpStatusResponseException exception, params string[] composePath )
      {
         reply = this.GetRealPath( path, realPathControl, composePath );

         NameResponsePayload response = ( reply as NameResponsePayload );

         if( response != null )
         {
            exception = null;

            string realPath = String.Empty;

            // A name reply with no entries is treated as a protocol error and is thrown whatever
            // throwException says.
            if( response.FilenameAttributesPairs.Length > 0 )
            {
               realPath = response.FilenameAttributesPairs[ 0 ].Filename;
               attributes = response.FilenameAttributesPairs[ 0 ].Attributes;

               // Customer API requirement...
               if( getAttributes && ( EffectiveServerVersion < Constants.SFtpVersion6 ) )
               {
                  // This stat asks for no specific attribute flags. A not-found status gives null
                  // here, while any other error status throws even from the non-throwing
                  // overloads.
                  attributes = GetItemAttributes( realPath, SFtpConstants.ValidAttributeFlags.None );
               }

            }
            else
            {
               throw new SFtpException( "GetRealPath()'s reply did not contain any filenames." );
            }

            return ( realPath );
         }

         // The request accepted only name and status replies, so anything that is not a name reply
         // is taken to be a status reply.
         StatusResponsePayload statusResponse = (StatusResponsePayload)reply;

         // The exception is always built, so non-throwing callers can inspect the status code and
         // message through the out parameter.
         exception = new SFtpStatusResponseException( statusResponse, "SFtp.GetRealPath( {0} ) got a status: {1}: {2}.", path, statusResponse.Code, statusResponse.Message );

         if( throwException )
         {
            throw exception;
         }

         attributes = null;
         return ( null );
      }
      #endregion

      #region File/Directory Attribute ( SSH_FXP_STAT & SSH_FXP_FSTAT )
      /// <summary>
      /// Stats a path. An attribute reply returns its attributes; a status of no-such-file or
      /// no-such-path returns null, so "missing" can be told apart from an error. Every other
      /// status throws.
      /// </summary>
      public Attrs GetItemAttributes( string path, SFtpConstants.ValidAttributeFlags desiredAttributes )
      {
         Attrs attributes = null;

         GetFileAttributesPayload request = new GetFileAttributesPayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Path = path;
         request.Flags = desiredAttributes;

         TraceWriterInternal.WriteLine( "SFtp.GetItemAttributes() '{0}', Desired: '{1}'", request.Path, request.Flags );

         PacketIOManagerInternal.SendPayload( request );

         SSHPacketPayload reply = ReceiveRequestPayload( request.RequestID, typeof( AttrsResponsePayload ), typeof( StatusResponsePayload ) );
         AttrsResponsePayload attrResponse = reply as AttrsResponsePayload;

         if( attrResponse != null )
         {
            attributes = attrResponse.Attributes;
            // The trace calls ToString on the attributes, so an attribute reply with null
            // Attributes would fail here before returning.
            TraceWriterInternal.WriteLine( "SFtp.GetItemAttributes() received AttrsResponse. {0}", attributes.ToString() );

            return ( attributes );
         }

         StatusResponsePayload response = (StatusResponsePayload)reply;

         TraceWriterInternal.WriteLine( "SFtp.GetItemAttributes() received status code '{0}'", response.Code );

         // Both not-found codes map to null. Callers such as ItemExists depend on this to report
         // false without an exception.
         if( ( response.Code == SFtpConstants.StatusResponse.SSH_FX_NO_SUCH_FILE ) || ( response.Code == SFtpConstants.StatusResponse.SSH_FX_NO_SUCH_PATH ) )
         {
            return ( null );
         }

         throw new SFtpStatusResponseException( response, "SFtp.GetItemAttributes( \"{0}\" ) got a status: {1}: {2}.", path, response.Code, response.Message );
      }

      /// <summary>
      /// Same rules as the path overload, applied to an open handle: attributes, null on the two
      /// not-found codes, otherwise an exception.
      /// </summary>
      public Attrs GetItemAttributes( byte[] handle, SFtpConstants.ValidAttributeFlags desiredAttributes )
      {
         Attrs attributes = null;

         GetOpenFileAttributesPayload request = new GetOpenFileAttributesPayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Handle = handle;
         request.Flags = desiredAttributes;

         TraceWriterInternal.WriteLine( "SFtp.GetItemAttributes() <{0}>, Desired: '{1}'", request.Handle, request.Flags );

         PacketIOManagerInternal.SendPayload( request );

         SSHPacketPayload reply = ReceiveRequestPayload( request.RequestID, typeof( AttrsResponsePayload ), typeof( StatusResponsePayload ) );
         AttrsResponsePayload attrResponse = reply as AttrsResponsePayload;

         if( attrResponse != null )
         {
            attributes = attrResponse.Attributes;
            TraceWriterInternal.WriteLine( "SFtp.GetItemAttributes() received AttrsResponse. {0}", attributes.ToString() );
            return ( attributes );
         }

         StatusResponsePayload response = (StatusResponsePayload)reply;

         TraceWriterInternal.WriteLine( "SFtp.GetItemAttributes() received status code '{0}'", response.Code );

         if( ( response.Code == SFtpConstants.StatusResponse.SSH_FX_NO_SUCH_FILE ) || ( response.Code == SFtpConstants.StatusResponse.SSH_FX_NO_SUCH_PATH ) )
         {
            return ( null );
         }

         throw new SFtpStatusResponseException( response, "SFtp.GetItemAttributes( <{0}> ) got a status: {1}: {2}.", handle, response.Code, response.Message );
      }

      /// <summary>
      /// Sets attributes on a path. Any status other than SSH_FX_OK throws. The attributes object
      /// is handed to the request's constructor, and the request's copy of it is what gets
      /// validated and sent.
      /// </summary>
      public void SetItemAttributes( string path, Attrs attributes )
      {
         SetFileAttributesPayload request = new SetFileAttributesPayload( attributes );
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Path = path;

         TraceWriterInternal.WriteLine( "SFtp.SetItemAttributes() '{0}', Attrs: '{1}'", request.Path, request.Attributes );

         // Will trace writer warning if we didn't set the validflags correctly...
         request.Attributes.Validate( TraceWriterInternal );


         PacketIOManagerInternal.SendPayload( request );

         StatusResponsePayload response = ReceiveRequestPayload<StatusResponsePayload>( request.RequestID );

         if( response.Code != SFtpConstants.StatusResponse.SSH_FX_OK )
         {
            TraceWriterInternal.WriteLine( "SFtp.SetItemAttributes() received status code '{0}'", response.Code );

            throw new SFtpStatusResponseException( response, "SFtp.SetItemAttributes( {0} ) got a status: {1}: {2}.", path, response.Code, response.Message );
         }
      }

      /// <summary>
      /// Checks existence by two methods that depend on the server version. Below v6 a stat is
      /// used, and any non-null attributes count as existence. From v6 on, REALPATH with the
      /// stat-if control is used, and the reported type must equal desiredType.
      /// </summary>
      public bool ItemExists( string path, SFtpConstants.ItemType desiredType, out Attrs attributes )
      {
         SFtpStatusResponseException exception;
         bool itemExists;

         attributes = null;

         if( this.EffectiveServerVersion < Constants.SFtpVersion6 )
         {
            try
            {
               // A not-found reply gives null and so false. Other status errors throw
               // SFtpStatusResponseException, which is caught just below and also turns into
               // false.
               attributes = GetItemAttributes( path, SFtpConstants.ValidAttributeFlags.None );

               itemExists = ( attributes != null );
            }
            catch( SFtpStatusResponseException )
            {
               itemExists = false;
            }
         }
         else
         {
            // The non-throwing overload is used, so a failed lookup arrives in the exception out
            // parameter instead of being thrown. No compose paths are sent.
            GetRealPath( path, SFtpConstants.RealPathControl.SSH_FXP_REALPATH_STAT_IF, out attributes, out exception, new string[ 0 ] );

            if( exception == null )
            {
               // The result is true only when the server's reported type matches the requested
               // type. For example, a path that exists as a directory is reported as not existing
               // when a file type is asked for.
               itemExists = ( attributes.Type == desiredType );
            }
            else
            {
               itemExists = false;
            }
         }

         return ( itemExists );
      }
      #endregion

      #region RENAME
      /// <summary>
      /// Renames a path. The flags are passed on as given, and any status other than SSH_FX_OK
      /// throws with both paths in the message.
      /// </summary>
      public void RenameItem( string oldPath, string newPath, SFtpConstants.RenameFlags flags )
      {
         RenameFilePayload request = new RenameFilePayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.OldPath = oldPath;
         request.NewPath = newPath;
         request.Flags = flags;

         PacketIOManagerInternal.SendPayload( request );

         StatusResponsePayload response = ReceiveRequestPayload<StatusResponsePayload>( request.RequestID );

         if( response.Code != SFtpConstants.StatusResponse.SSH_FX_OK )
         {
            throw new SFtpStatusResponseException( response, "SFtp.RenameItem( \"{0}\", \"{1}\" ) got a status: {2}: {3}.", oldPath, newPath, response.Code, response.Message );
         }
      }
      #endregion

      #region CREATE/REMOVE

      #region CreateFile
      /// <summary>
      /// Creates a file by opening it with create-new and write access, then closing the handle at
      /// once. Any failure to open throws from OpenFile, and no handle is left to close.
      /// </summary>
      public void CreateFile( string path, Attrs attributes )
      {
         byte[] handle = OpenFile( path, attributes, SFtpConstants.AccessFlags.ACE4_WRITE_DATA | SFtpConstants.AccessFlags.ACE4_WRITE_ATTRIBUTES, SFtpConstants.OpenFileFlags.SSH_FXF_CREATE_NEW );

         CloseHandle( handle );
      }

      /// <summary>
      /// Creates a directory with the given attributes. Any status other than SSH_FX_OK throws.
      /// </summary>
      public void CreateDirectory( string path, Attrs attributes )
      {
         CreateDirectoryPayload request = new CreateDirectoryPayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Path = path;
         request.Attributes = attributes;

         PacketIOManagerInternal.SendPayload( request );

         StatusResponsePayload response = ReceiveRequestPayload<StatusResponsePayload>( request.RequestID );

         if( response.Code != SFtpConstants.StatusResponse.SSH_FX_OK )
         {
            throw new SFtpStatusResponseException( response, "SFtp.CreateDirectory( \"{0}\" ) got a status: {1}: {2}.", path, response.Code, response.Message );
         }
      }
      #endregion

      #region RemoveFile & RemoveDirectory
      /// <summary>
      /// Removes a file. Any status other than SSH_FX_OK throws with the path in the message.
      /// </summary>
      public void RemoveFile( string path )
      {
         RemoveFilePayload request = new RemoveFilePayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Filename = path;

         PacketIOManagerInternal.SendPayload( request );

         StatusResponsePayload response = ReceiveRequestPayload<StatusResponsePayload>( request.RequestID );

         if( response.Code != SFtpConstants.StatusResponse.SSH_FX_OK )
         {
            throw new SFtpStatusResponseException( response, "SFtp.RemoveFile( \"{0}\" ) got a status: {1}: {2}.", path, response.Code, response.Message );
         }
      }

      /// <summary>
      /// Removes a directory. Any status other than SSH_FX_OK throws with the path in the message.
      /// </summary>
      public void RemoveDirectory( string path )
      {
         RemoveDirectoryPayload request = new RemoveDirectoryPayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Path = path;

         PacketIOManagerInternal.SendPayload( request );

         StatusResponsePayload response = ReceiveRequestPayload<StatusResponsePayload>( request.RequestID );

         if( response.Code != SFtpConstants.StatusResponse.SSH_FX_OK )
         {
            throw new SFtpStatusResponseException( response, "SFtp.RemoveDirectory( \"{0}\" ) got a status: {1}: {2}.", path, response.Code, response.Message );
         }
      }
      #endregion
      #endregion

      #region OPEN/CLOSE ( SSH_FXP_OPENDIR|SSH_FXP_OPEN & SSH_FXP_CLOSE )
      #region OpenDirectory
      /// <summary>
      /// Opens a directory and returns the server's handle. The caller owns that handle and must
      /// release it with CloseHandle; ReadDirectory(string) does this for itself. A status reply
      /// throws.
      /// </summary>
      public byte[] OpenDirectory( string path )
      {
         OpenDirectoryPayload request = new OpenDirectoryPayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Path = path;

         PacketIOManagerInternal.SendPayload( request );

         SSHPacketPayload response = ReceiveRequestPayload( request.RequestID, typeof( HandleResponsePayload ), typeof( StatusResponsePayload ) );

         HandleResponsePayload handleResponse = response as HandleResponsePayload;

         if( handleResponse != null )
         {
            return ( handleResponse.Handle );
         }

         StatusResponsePayload statusResponse = (StatusResponsePayload)response;

         throw new SFtpStatusResponseException( statusResponse, "SFtp.OpenDirectory( \"{0}\" ) got a status: {1}: {2}.", path, statusResponse.Code, statusResponse.Message );
      }
      #endregion

      #region OpenFile
      /// <summary>
      /// Opens a file and returns its handle for ReadFile, WriteFile and CloseHandle. The same
      /// request carries both the access mask and the open flags whatever the server version. A
      /// status reply throws.
      /// </summary>
      public byte[] OpenFile( string path, Attrs attributes, SFtpConstants.AccessFlags desiredAccess, SFtpConstants.OpenFileFlags flags )
      {
         OpenFilePayload request = new OpenFilePayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Filename = path;
         request.DesiredAccess = desiredAccess;
         request.Flags = flags;
         request.Attributes = attributes;

         // Only the trace depends on the version: below v6 it also shows the v3 flags, which
         // ToOpenFileFlagsV3 derives from the access mask and the open flags together.
         if( EffectiveServerVersion >= Constants.SFtpVersion6 )
         {
            TraceWriterInternal.WriteLine( "SFtp.OpenFile() '{0}', Access: '{1}', Flags: '{2}'", request.Filename, request.DesiredAccess, request.Flags );
         }
         else
         {
            TraceWriterInternal.WriteLine( "SFtp.OpenFile() '{0}', Access: '{1}', Flags: '{2}', V3 Flags: '{3}'", request.Filename, request.DesiredAccess, request.Flags, OpenFilePayload.ToOpenFileFlagsV3( request.DesiredAccess, request.Flags ) );
         }


         PacketIOManagerInternal.SendPayload( request );

         SSHPacketPayload response = ReceiveRequestPayload( request.RequestID, typeof( HandleResponsePayload ), typeof( StatusResponsePayload ) );

         HandleResponsePayload handleResponse = response as HandleResponsePayload;

         if( handleResponse != null )
         {
            return ( handleResponse.Handle );
         }

         StatusResponsePayload statusResponse = (StatusResponsePayload)response;

         throw new SFtpStatusResponseException( statusResponse, "SFtp.OpenFile( \"{0}\" ) got a status: {1}: {2}.", path, statusResponse.Code, statusResponse.Message );
      }
      #endregion

      #region Close Handle
      /// <summary>
      /// Releases a handle. A status other than OK is only traced, never thrown, so this method can
      /// run from a finally block without hiding the original exception.
      /// </summary>
      public void CloseHandle( byte[] handle )
      {
         CloseHandlePayload request = new CloseHandlePayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Handle = handle;

         PacketIOManagerInternal.SendPayload( request );

         StatusResponsePayload response = ReceiveRequestPayload<StatusResponsePayload>( request.RequestID );

         if( response.Code != SFtpConstants.StatusResponse.SSH_FX_OK )
         {
            TraceWriterInternal.WriteLine( "SFtp.CloseHandle() for req#{2} got an unexpected status: {0}: {1}. Ignored", response.Code, response.Message, response.RequestID );
         }
      }
      #endregion
      #endregion

      #region READ/WRITE ( SSH_FXP_READDIR & SSH_FXP_READ/SSH_FXP_WRITE)
      #region Directory Read Methods
      /// <summary>
      /// The directory handle is closed even if reading throws.
      /// </summary>
      public NameResponsePayload[] ReadDirectory( string path )
      {
         byte[] handle = OpenDirectory( path );

         NameResponsePayload[] entries;

         try
         {
            // If reading throws, the finally block still closes the handle, and the read's
            // exception is the one that propagates, since CloseHandle does not throw on a status
            // error.
            entries = ReadDirectory( handle );
         }
         finally
         {
            CloseHandle( handle );
         }

         return ( entries );
      }

      /// <summary>
      /// Sends READDIR requests on the handle until the server reports the end. The result has one
      /// entry per name reply, and each entry can hold many names. For example, two name batches
      /// followed by an EOF status give an array of length 2.
      /// </summary>
      public NameResponsePayload[] ReadDirectory( byte[] handle )
      {
         List<NameResponsePayload> entries = new List<NameResponsePayload>();

         // One request object is reused for every round, and a fresh RequestID is taken each time
         // so that each reply is matched to its own round.
         ReadDirectoryPayload request = new ReadDirectoryPayload();

         do
         {
            request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
            request.Handle = handle;

            PacketIOManagerInternal.SendPayload( request );

            SSHPacketPayload response = ReceiveRequestPayload( request.RequestID, typeof( NameResponsePayload ), typeof( StatusResponsePayload ) );

            NameResponsePayload nameResponse = response as NameResponsePayload;

            if( nameResponse != null )
            {
               entries.Add( nameResponse );

               // A name reply flagged as the end of the list ends the loop without sending another
               // request.
               if( nameResponse.EndOfList )
                  break;
            }
            else
            {
               StatusResponsePayload statusResponse = (StatusResponsePayload)response;

               // EOF is the normal way the list ends. Any other status throws, and the entries
               // already collected are discarded.
               if( statusResponse.Code != SFtpConstants.StatusResponse.SSH_FX_EOF )
               {
                  throw new SFtpStatusResponseException( statusResponse, "SFtp.ReadDirectory( <handle>) got a status: {0}: {1}.", statusResponse.Code, statusResponse.Message );
               }

               break;
            }
         }
         while( true );

         return ( entries.ToArray() );
      }
      #endregion

      #region WriteFile
      /// <summary>
      /// Sends a WRITE request and returns it without waiting. Its RequestID lets the reply be
      /// collected later, so several writes can be in flight. A null handle, a null buffer or a
      /// count of zero throws before anything is sent.
      /// </summary>
      public WriteFilePayload SendWriteFileRequest( byte[] handle, long offset, byte[] buffer, int bufferOffset, int count )
      {
         if( handle == null )
            throw new ArgumentNullException( "handle" );
         if( ( buffer == null ) || ( count == 0 ) )
            throw new ArgumentException( "buffer is null or count is zero" );

         WriteFilePayload request = new WriteFilePayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Handle = handle;
         request.Offset = offset;
         // The request holds the caller's buffer along with its offset and count, so that range
         // must stay unchanged until the write has been sent.
         request.Data = buffer;
         request.DataOffset = bufferOffset;
         request.DataCount = count;

         PacketIOManagerInternal.SendPayload( request );

         return request;
      }

      /// <summary>
      /// Waits for the write's status and throws if it is not OK.
      /// </summary>
      public StatusResponsePayload ReceiveWriteFileResponse( WriteFilePayload writeFileRequest )
      {
         return ( ReceiveWriteFileResponse( writeFileRequest, wait: true, throwExceptions: true ) );
      }

      public StatusResponsePayload ReceiveWriteFileResponse( WriteFilePayload writeFileRequest, bool wait )
      {
         return ( ReceiveWriteFileResponse( writeFileRequest, wait, throwExceptions: true ) );
      }

      /// <summary>
      /// When throwExceptions is false the status is returned unchecked, so the caller must inspect
      /// Code itself.
      /// </summary>
      public StatusResponsePayload ReceiveWriteFileResponse( WriteFilePayload writeFileRequest, bool wait, bool throwExceptions )
      {
         if( writeFileRequest == null )
            throw new ArgumentNullException( "writeFileRequest" );

         // With wait set to false this only checks for a reply. Whatever comes back, including
         // null, goes through the check below.
         StatusResponsePayload response = ReceiveRequestPayload<StatusResponsePayload>( writeFileRequest.RequestID, wait );

         if( throwExceptions )
         {
            return ( ReceiveWriteFileResponse( response ) );
         }
         else
         {
            return ( response );
         }
      }

      /// <summary>
      /// Throws when a status is present and is not OK. A null status passes through as null, which
      /// is the result of a non-waiting check that found nothing.
      /// </summary>
      protected StatusResponsePayload ReceiveWriteFileResponse( StatusResponsePayload writeFileResponse )
      {
         if( ( writeFileResponse != null ) && ( writeFileResponse.Code != SFtpConstants.StatusResponse.SSH_FX_OK ) )
         {
            TraceWriterInternal.WriteLine( "SFtp.ReceiveWriteFileResponse() for req#{2} got a status: {0}: {1}.", writeFileResponse.Code, writeFileResponse.Message, writeFileResponse.RequestID );

            throw new SFtpStatusResponseException( writeFileResponse, "SFtp.ReceiveWriteFileResponse() got a status: {0}: {1}.", writeFileResponse.Code, writeFileResponse.Message );
         }

         return ( writeFileResponse );
      }

      /// <summary>
      /// Synchronous write: sends the request, then blocks until its status arrives, and throws if
      /// that status is not OK.
      /// </summary>
      public void WriteFile( byte[] handle, long offset, byte[] buffer, int bufferOffset, int count )
      {
         WriteFilePayload request = SendWriteFileRequest( handle, offset, buffer, bufferOffset, count );

         ReceiveWriteFileResponse( request );
      }

      /// <summary>
      /// Sends the request at once on the calling thread. Only the wait for its status is
      /// asynchronous, and the returned IAsyncResult must be passed to EndWriteFile.
      /// </summary>
      public IAsyncResult BeginWriteFile( byte[] handle, long offset, byte[] buffer, int bufferOffset, int count, AsyncCallback callback, object state )
      {
         WriteFilePayload request = SendWriteFileRequest( handle, offset, buffer, bufferOffset, count );

         return BeginReceiveRequestPayload<StatusResponsePayload>( callback, state, request.RequestID );
      }

      public void EndWriteFile( IAsyncResult asyncResult )
      {
         // The status is typed from the async receive and then put through the same OK check as
         // the synchronous path.
         StatusResponsePayload response = EndReceiveRequestPayload<StatusResponsePayload>( asyncResult );

         ReceiveWriteFileResponse( response );
      }
      #endregion

      #region ReadFile
      /// <summary>
      /// Sends a READ request for up to count bytes at offset and returns it without waiting. A
      /// null handle, or a count of zero or less, throws before anything is sent.
      /// </summary>
      public ReadFilePayload SendReadFileRequest( byte[] handle, long offset, int count )
      {
         if( handle == null )
            throw new ArgumentNullException( "handle" );

         if( count <= 0 )
            throw new ArgumentException( "must be greater than zero", "count" );

         ReadFilePayload request = new ReadFilePayload();
         request.RequestID = RequestIDGeneratorInternal.PacketSequenceNumber;
         request.Handle = handle;
         request.Offset = offset;
         request.ReadLength = count;


         PacketIOManagerInternal.SendPayload( request );

         return request;
      }

      public byte[] ReceiveReadFileResponse( ReadFilePayload readFileRequest )
      {
         return ( ReceiveReadFileResponse( readFileRequest, wait: true ) );
      }

      /// <summary>
      /// Accepts either a data reply or a status reply for the request's ID, then turns it into
      /// bytes or an exception.
      /// </summary>
      public byte[] ReceiveReadFileResponse( ReadFilePayload readFileRequest, bool wait )
      {
         if( readFileRequest == null )
            throw new ArgumentNullException( "readFileRequest" );

         SSHPacketPayload response = ReceiveRequestPayload( readFileRequest.RequestID, wait, typeof( DataResponsePayload ), typeof( StatusResponsePayload ) );

         return ( ReceiveReadFileResponse( response ) );
      }

      /// <summary>
      /// A data reply yields its bytes, possibly fewer than were asked for. An EOF status yields
      /// the shared empty buffer. Any other status throws.
      /// </summary>
      protected byte[] ReceiveReadFileResponse( SSHPacketPayload readFileResponse )
      {
         DataResponsePayload readResponse = readFileResponse as DataResponsePayload;

         if( readResponse != null )
         {
            return ( readResponse.Data );
         }

         StatusResponsePayload response = (StatusResponsePayload)readFileResponse;

         if( response.Code == SFtpConstants.StatusResponse.SSH_FX_EOF )
         {
            // valid EOF: end of file...
            return ( EmptyBufferInternal );
         }
         else
         {
            TraceWriterInternal.WriteLine( "SFtp.ReceiveReadFileResponse() for req#{2} got a status: {0}: {1}.", response.Code, response.Message, response.RequestID );

            throw new SFtpStatusResponseException( response, "SFtp.ReceiveReadFileResponse() for req#{2} got a status: {0}: {1}.", response.Code, response.Message, response.RequestID );
         }
      }

      /// <summary>
      /// Synchronous read into the caller's buffer. It returns the number of bytes copied, which is
      /// 0 at end of file because EOF yields the empty buffer.
      /// </summary>
      public int ReadFile( byte[] handle, long offset, byte[] buffer, int bufferOffset, int count )
      {
         ReadFilePayload request = SendReadFileRequest( handle, offset, count );

         byte[] readBuffer = ReceiveReadFileResponse( request );

         int receivedLength = readBuffer.Length;

         // SFTP Extension: Stream-read extension can return message-sized read-buffers (where SFtp V3 is limited to 32KB).
         // Should not happen, but if reeived buffered is too long, don't blow-up....
         if( receivedLength > count )
         {
            TraceWriterInternal.WriteLine( "SFtp.ReadFile() **Protocol violation** Received {0} bytes > requested bytes of {1}. File offset {2}. Buffer offset {3}. Buffering remaining data", receivedLength, count, offset, bufferOffset );
            receivedLength = count;
         }

         // The caller's buffer must have room for receivedLength bytes starting at bufferOffset,
         // or BlockCopy throws.
         System.Buffer.BlockCopy( readBuffer, 0, buffer, bufferOffset, receivedLength );

         return ( receivedLength );
      }

      /// <summary>
      /// The request is sent at once. Only the wait for its data or status reply is asynchronous,
      /// and EndReadFile gives the bytes.
      /// </summary>
      public IAsyncResult BeginReadFile( byte[] handle, long offset, int count, AsyncCallback callback, object state )
      {
         ReadFilePayload request = SendReadFileRequest( handle, offset, count );

         return BeginReceiveRequestPayload( callback, state, request.RequestID, typeof( DataResponsePayload ), typeof( StatusResponsePayload ) );
      }

      /// <summary>
      /// Goes through the same conversion as the synchronous read, so EOF gives an empty array and
      /// any other error status throws.
      /// </summary>
      public byte[] EndReadFile( IAsyncResult asyncResult )
      {
         SSHPacketPayload response = EndReceiveRequestPayload( asyncResult );

         return ( ReceiveReadFileResponse( response ) );
      }
      #endregion
      #endregion

      #region INBOUND PACKET HANDLING
      /// <summary>
      /// Blocks until a reply of the given type with this request ID arrives, then casts it to that
      /// type.
      /// </summary>
      public PayloadType ReceiveRequestPayload<PayloadType>( int requestID ) where PayloadType : SSHPacketPayload
      {
         return ( (PayloadType)ReceiveRequestPayload( requestID, wait: true, payloadTypes: new Type[] { typeof( PayloadType ) } ) );
      }

      public PayloadType ReceiveRequestPayload<PayloadType>( int requestID, bool wait ) where PayloadType : SSHPacketPayload
      {
         return ( (PayloadType)ReceiveRequestPayload( requestID, wait, payloadTypes: new Type[] { typeof( PayloadType ) } ) );
      }

      public SSHPacketPayload ReceiveRequestPayload( int requestID, params Type[] payloadTypes )
      {
         return ( ReceiveRequestPayload( requestID, wait: true, payloadTypes: payloadTypes ) );
      }

      /// <summary>
      /// Every receive path ends here or in the Begin form. The filter passed to the packet manager
      /// accepts a payload only when MatchRequestID finds the same request ID, so replies to other
      /// outstanding requests are not taken.
      /// </summary>
      public SSHPacketPayload ReceiveRequestPayload( int requestID, bool wait, params Type[] payloadTypes )
      {
         string typeString = SSHPacketIOManager.PayloadTypesToString( payloadTypes );

         TraceWriterInternal.WriteLine( "SFtp.ReceiveRequestPayload {2} for response to req#{1}. Packet(s) {0}", typeString, requestID, wait ? "waits" : "checks" );

         return ( this.PacketIOManagerInternal.ReceivePayload( ( _payload ) => MatchRequestID( requestID, _payload, "SFtp.ReceiveRequestPayload()" ), wait, false, payloadTypes ) );
      }

      /// <summary>
      /// Async form for a single reply type. The reply is obtained with EndReceiveRequestPayload.
      /// </summary>
      public IAsyncResult BeginReceiveRequestPayload<PayloadType>( AsyncCallback callback, Object state, int requestID ) where PayloadType : SSHPacketPayload
      {
         return this.BeginReceiveRequestPayload( callback, state, requestID, typeof( PayloadType ) );
      }

      public IAsyncResult BeginReceiveRequestPayload( AsyncCallback callback, Object state, int requestID, params Type[] payloadTypes )
      {
         string typeString = SSHPacketIOManager.PayloadTypesToString( payloadTypes );

         TraceWriterInternal.WriteLine( "SFtp.BeginReceiveRequestPayload looks for response to request #{1}. Packet(s) {0}", typeString, requestID );

         // The same request-ID filter as the synchronous receive. The different label in the trace
         // shows when a payload was matched through this async path.
         return PacketIOManagerInternal.BeginReceivePayload( callback, state, ( _payload ) => MatchRequestID( requestID, _payload, "SFtp.BeginReceiveRequestPayload() ThreadPool" ), false, payloadTypes );
      }

      /// <summary>
      /// Casts the completed payload to the requested type, so the type must match the one given to
      /// the Begin call.
      /// </summary>
      public PayloadType EndReceiveRequestPayload<PayloadType>( IAsyncResult asyncResult ) where PayloadType : SSHPacketPayload
      {
         return ( (PayloadType)PacketIOManagerInternal.EndReceivePayload( asyncResult ) );
      }

      public SSHPacketPayload EndReceiveRequestPayload( IAsyncResult asyncResult )
      {
         return ( PacketIOManagerInternal.EndReceivePayload( asyncResult ) );
      }

      /// <summary>
      /// Filter used by every receive: it accepts only SFTP payloads whose RequestID equals the one
      /// awaited. Other payloads, including non-SFTP ones, are declined, and only a match is
      /// traced.
      /// </summary>
      protected bool MatchRequestID( int requestID, SSHPayload payload, string whoIs )
      {
         SFtpPayload sFtpPayload = ( payload as SFtpPayload );
         bool wantPayload = ( sFtpPayload != null ) && ( sFtpPayload.RequestID == requestID );

         if( wantPayload )
         {
            TraceWriterInternal.WriteLine( "...{0} takes packet {1}. Req#{2}.", whoIs, payload.GetType().Name, sFtpPayload.RequestID );
         }

         return ( wantPayload );
      }
      #endregion

   }
}
