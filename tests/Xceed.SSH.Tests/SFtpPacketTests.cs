/*
 * Unit tests that check the byte layout of version-dependent SFTP packets without any server. Wire
 * builds the expected bytes from a list of typed fields. Read parses a payload after skipping its
 * leading packet type byte, and AssertWrites checks both the size a payload reports and the bytes
 * it writes. Session is a bare SFtp object with its effective server version set directly, which
 * is what a payload uses to choose its version 3 or version 6 layout. Several tests read a packet
 * and then write the same Attrs back, so every field must round-trip byte for byte.
 */
using System;
using System.Buffers.Binary;
using System.IO;
using System.Text;
using Xceed.SSH.Core;
using Xceed.SSH.SFtp;
using Xunit;

namespace Xceed.SSH.Tests
{
  /// <summary>
  /// The SFTP packets whose layout depends on the version, against layouts written out field by
  /// field from draft-ietf-secsh-filexfer-02 (version 3) and -13 (version 6).
  /// </summary>
  public class SFtpPacketTests
  {
    /// <summary>
    /// Derives from SFtp only to set EffectiveServerVersionInternal; no connection is made.
    /// </summary>
    private class Session : SFtp.SFtp
    {
      public Session( int version )
      {
        this.EffectiveServerVersionInternal = version;
      }
    }

    /// <summary>
    /// Distinct second counts make a swapped time field show up, and all of them fit in the 32 bits
    /// that version 3 uses.
    /// </summary>
    private const uint ATime = 1000000000, CrTime = 999999999, MTime = 1234567890;

    // Big-endian wire fields: byte, uint32 (uint), uint64 (long), string (string as UTF-8, byte[]).
    private static byte[] Wire( params object[] fields )
    {
      MemoryStream stream = new MemoryStream();
      byte[] buffer = new byte[ 8 ];

      foreach( object field in fields )
      {
        switch( field )
        {
          case byte value: stream.WriteByte( value ); break;
          // A uint becomes 4 big-endian bytes; for example 0x81A4u gives 00 00 81 A4.
          case uint value: BinaryPrimitives.WriteUInt32BigEndian( buffer, value ); stream.Write( buffer, 0, 4 ); break;
          // A long becomes an 8-byte field, so the (long) casts are what make a time 64-bit in the
          // version 6 layouts.
          case long value: BinaryPrimitives.WriteInt64BigEndian( buffer, value ); stream.Write( buffer, 0, 8 ); break;
          // A string recurses as its UTF-8 bytes, which get a uint32 length prefix; for example
          // "f" gives 00 00 00 01 66.
          case string value: stream.Write( Wire( Encoding.UTF8.GetBytes( value ) ) ); break;
          // The length goes through Wire as a uint, so it is big-endian too, and the raw bytes
          // follow.
          case byte[] value: stream.Write( Wire( ( uint )value.Length ) ); stream.Write( value ); break;
          // Any other type is rejected, for example an int literal without the u suffix, so a
          // field of the wrong width cannot slip in.
          default: throw new ArgumentException( field.GetType().Name );
        }
      }

      return stream.ToArray();
    }

    /// <summary>
    /// One tick is 100 ns, so 500 ns of sub-second access time becomes 5 ticks.
    /// </summary>
    private static DateTime Utc( uint seconds, long ticks = 0 ) => DateTime.UnixEpoch.AddSeconds( seconds ).AddTicks( ticks );

    private static T Read<T>( T payload, byte[] packet ) where T : SSHPacketPayload
    {
      payload.ReadPayload( packet[ 1.. ] ); // the ID byte is read by the packet manager
      return payload;
    }

    private static void AssertWrites( byte[] expected, SSHPacketPayload payload )
    {
      // Size and bytes are checked separately, so the test fails if the size calculation and the
      // writer disagree.
      Assert.Equal( expected.Length, payload.GetCurrentSize() );
      Assert.Equal( expected, payload.GetBytes() );
    }

    private static void AssertWrites( byte[] expected, Attrs attrs )
    {
      MemoryStream stream = new MemoryStream();
      // Checks the count WritePayload returns, the static size Attrs.GetSize computes, and the
      // bytes written.
      Assert.Equal( expected.Length, attrs.WritePayload( stream ) );
      Assert.Equal( expected.Length, Attrs.GetSize( attrs ) );
      Assert.Equal( expected, stream.ToArray() );
    }

    [Fact]
    public void Attrs_Version3_TypeFromPermissionsAndOneFlagForBothTimes()
    {
      // SIZE | UIDGID | PERMISSIONS | ACMODTIME | EXTENDED
      byte[] wire = Wire( 0x8000000Fu, 1234L, 1000u, 100u, 0x81A4u /* 0100644 */, ATime, MTime, 1u, "x@example.org", new byte[] { 1, 2 } );
      Attrs attrs = new Attrs { Version = 3 };
      attrs.ReadPayload( wire );

      // Version 3 has no type field, so the type comes from the file-type bits of the permissions:
      // 0x81A4 contains 0x8000, a regular file.
      Assert.Equal( SFtpConstants.ItemType.RegularFile, attrs.Type );
      Assert.Equal( 1234L, attrs.Size );
      Assert.Equal( 0x81A4u, attrs.Permissions );
      Assert.Equal( Utc( ATime ), attrs.AccessDateTime.Value.ToUniversalTime() );
      Assert.Equal( Utc( MTime ), attrs.ModifyDateTime.Value.ToUniversalTime() );
      Assert.Null( attrs.CreateDateTime );
      // Writing the attributes back must reproduce the input exactly, extension included.
      AssertWrites( wire, attrs );

      // Forced flags pick the fields; a create time has no value here and is not sent.
      attrs.ForcedValidAttributeFlags = SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.CreateTime;
      // Version 3 has one flag, ACMODTIME (0x8), for both times, so forcing ModifyTime also sends
      // the access time.
      AssertWrites( Wire( 0x8u, ATime, MTime ), attrs );
    }

    [Fact]
    public void Attrs_Version6_EveryFieldInDraftOrder()
    {
      // Every flag of draft-13 (not the obsolete UIDGID, 0x2), SUBSECOND_TIMES among them.
      byte[] wire = Wire( 0x8000FFFDu, ( byte )2, 4096L, 8192L, "alice", "staff", 0x41EDu /* 040755 */,
                          ( long )ATime, 500u, ( long )CrTime, 100u, ( long )MTime, 123456700u, ( long )MTime + 1, 0u,
                          new byte[ 8 ], 0x11u, 0xFFu, ( byte )2, "inode/directory", 3u, new byte[] { 0x64 },
                          1u, "x@example.org", new byte[] { 1, 2 } );
      Attrs attrs = new Attrs { Version = 6 };
      attrs.ReadPayload( wire );

      Assert.Equal( SFtpConstants.ItemType.Directory, attrs.Type );
      Assert.Equal( 4096L, attrs.Size );
      // Nanoseconds are divided by 100 to give ticks: 500 gives 5, 100 gives 1 and 123456700 gives
      // 1234567.
      Assert.Equal( Utc( ATime, 5 ), attrs.AccessDateTime.Value.ToUniversalTime() );
      Assert.Equal( Utc( CrTime, 1 ), attrs.CreateDateTime.Value.ToUniversalTime() );
      Assert.Equal( Utc( MTime, 1234567 ), attrs.ModifyDateTime.Value.ToUniversalTime() );
      // The bits 0x11 read as ReadOnly | Archive, and the 0xFF mask is kept as given.
      Assert.Equal( SFtpConstants.FileAttributeBits.ReadOnly | SFtpConstants.FileAttributeBits.Archive, attrs.FileAttributes );
      Assert.Equal( ( SFtpConstants.FileAttributeBits )0xFF, attrs.ValidFileAttributes );
      Assert.Equal( ( SFtpConstants.ValidAttributeFlags )0x8000FFFDu, attrs.ValidAttributeFlags );
      AssertWrites( wire, attrs );

      attrs.ForcedValidAttributeFlags = SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.SubsecondTimes;
      // 0x120 is MODIFYTIME (0x20) plus SUBSECOND_TIMES (0x100). The type byte is still written,
      // then only the modify time with its nanoseconds.
      AssertWrites( Wire( 0x120u, ( byte )2, ( long )MTime, 123456700u ), attrs );
    }

    [Fact]
    public void NameResponse_Version3_HasLongnameAndNoEndOfList()
    {
      // Type 104 is NAME: request id 7, a count of 1, then filename, longname, and attributes
      // carrying only PERMISSIONS (0x4).
      byte[] wire = Wire( ( byte )104, 7u, 1u, "a.txt", "-rw-r--r-- 1 u g 5 Jan 1 00:00 a.txt", 0x4u, 0x81A4u );
      NameResponsePayload payload = Read( new NameResponsePayload( new Session( 3 ) ), wire );

      FilenameAttributesPair pair = Assert.Single( payload.FilenameAttributesPairs );
      Assert.Equal( "a.txt", pair.Filename );
      Assert.Equal( "-rw-r--r-- 1 u g 5 Jan 1 00:00 a.txt", pair.Longname );
      // As in Attrs, the version 3 type is derived from the permission bits.
      Assert.Equal( SFtpConstants.ItemType.RegularFile, pair.Attributes.Type );
      Assert.False( payload.EndOfList );
    }

    [Fact]
    public void NameResponse_Version6_HasTypeByteAndEndOfList()
    {
      // At version 6 there is no longname. The attributes have no flags but still a type byte (2),
      // and a trailing byte of 1 sets end-of-list.
      byte[] wire = Wire( ( byte )104, 7u, 1u, "sub", 0x0u, ( byte )2, ( byte )1 );
      NameResponsePayload payload = Read( new NameResponsePayload( new Session( 6 ) ), wire );

      FilenameAttributesPair pair = Assert.Single( payload.FilenameAttributesPairs );
      Assert.Equal( "sub", pair.Filename );
      Assert.Equal( SFtpConstants.ItemType.Directory, pair.Attributes.Type );
      Assert.True( payload.EndOfList );
    }

    [Theory]
    [InlineData( SFtpConstants.AccessFlags.ReadData | SFtpConstants.AccessFlags.ReadAttributes, SFtpConstants.OpenFileFlags.OpenExisting, SFtpConstants.OpenFileFlagsV3.SSH_FXF_READ )]
    [InlineData( SFtpConstants.AccessFlags.WriteData, SFtpConstants.OpenFileFlags.SSH_FXF_CREATE_NEW, SFtpConstants.OpenFileFlagsV3.SSH_FXF_WRITE | SFtpConstants.OpenFileFlagsV3.SSH_FXF_CREAT | SFtpConstants.OpenFileFlagsV3.SSH_FXF_EXCL )]
    [InlineData( SFtpConstants.AccessFlags.WriteData, SFtpConstants.OpenFileFlags.CreateTruncate | SFtpConstants.OpenFileFlags.DenyWrite, SFtpConstants.OpenFileFlagsV3.SSH_FXF_WRITE | SFtpConstants.OpenFileFlagsV3.SSH_FXF_CREAT | SFtpConstants.OpenFileFlagsV3.SSH_FXF_TRUNC )]
    [InlineData( SFtpConstants.AccessFlags.WriteData | SFtpConstants.AccessFlags.AppendData, SFtpConstants.OpenFileFlags.AppendData | SFtpConstants.OpenFileFlags.OpenOrCreate, SFtpConstants.OpenFileFlagsV3.SSH_FXF_WRITE | SFtpConstants.OpenFileFlagsV3.SSH_FXF_APPEND | SFtpConstants.OpenFileFlagsV3.SSH_FXF_CREAT )]
    public void OpenFile_FoldsAccessAndDispositionIntoV3Pflags( SFtpConstants.AccessFlags access, SFtpConstants.OpenFileFlags flags, SFtpConstants.OpenFileFlagsV3 expected )
    {
      // Version 3 has a single pflags word, so access and disposition fold together. CREATE_NEW
      // becomes CREAT | EXCL and CREATE_TRUNCATE becomes CREAT | TRUNC, while DenyWrite has no
      // version 3 bit and does not appear.
      Assert.Equal( expected, OpenFilePayload.ToOpenFileFlagsV3( access, flags ) );
    }

    [Fact]
    public void OpenFile_Version3_WritesPflagsAndV3Attrs()
    {
      OpenFilePayload payload = new OpenFilePayload( new Session( 3 ) ) { RequestID = 9, Filename = "f", DesiredAccess = SFtpConstants.AccessFlags.WriteData, Flags = SFtpConstants.OpenFileFlags.CreateTruncate };
      payload.Attributes.Type = SFtpConstants.ItemType.File;

      // Type 3 is OPEN, and 0x1A is WRITE 0x2 | CREAT 0x8 | TRUNC 0x10. The attrs are just a zero
      // flags word, because version 3 has no type field.
      AssertWrites( Wire( ( byte )3, 9u, "f", 0x1Au /* WRITE | CREAT | TRUNC */, 0x0u ), payload );
    }

    [Fact]
    public void OpenFile_Version6_WritesAccessFlagsAndTypeByte()
    {
      OpenFilePayload payload = new OpenFilePayload( new Session( 6 ) ) { RequestID = 9, Filename = "f", DesiredAccess = SFtpConstants.AccessFlags.WriteData, Flags = SFtpConstants.OpenFileFlags.CreateTruncate };
      payload.Attributes.Type = SFtpConstants.ItemType.File;

      // Version 6 sends desired access and disposition as separate words, and its attrs add the
      // type byte 1 for a regular file after the zero flags.
      AssertWrites( Wire( ( byte )3, 9u, "f", 0x2u /* ACE4_WRITE_DATA */, 0x1u /* CREATE_TRUNCATE */, 0x0u, ( byte )1 ), payload );
    }

    [Fact]
    public void RealPath_Version6_WritesAndReadsControlByte()
    {
      RealPathPayload payload = new RealPathPayload { RequestID = 5, OriginalPath = "/home" };
      payload.SFtp = new Session( 6 );
      payload.ComposePaths.Add( "sub" );
      // Type 16 is REALPATH. With a compose path and no control byte set, STAT_IF (2) is written,
      // followed by each path.
      AssertWrites( Wire( ( byte )16, 5u, "/home", ( byte )2 /* STAT_IF */, "sub" ), payload );

      payload.ComposePaths.Clear();
      payload.ControlByte = SFtpConstants.RealPathControl.ReturnsAbsPathNoControls;
      // With no compose paths, a control byte that has been set is still written.
      AssertWrites( Wire( ( byte )16, 5u, "/home", ( byte )1 /* NO_CHECK */ ), payload );

      // The control byte is optional.
      payload = Read( new RealPathPayload { SFtp = new Session( 6 ) }, Wire( ( byte )16, 5u, "/home" ) );
      Assert.Equal( "/home", payload.OriginalPath );
      // A missing control byte reads back as null, not as a default.
      Assert.Null( payload.ControlByte );
    }

    [Fact]
    public void RealPath_Version3_HasNoControlByte()
    {
      RealPathPayload payload = new RealPathPayload { RequestID = 5, OriginalPath = "/home", ControlByte = SFtpConstants.RealPathControl.SSH_FXP_REALPATH_STAT_IF };
      payload.SFtp = new Session( 3 );
      payload.ComposePaths.Add( "sub" );

      // A version 3 REALPATH carries only the path; the control byte and compose paths are not
      // written even when set.
      AssertWrites( Wire( ( byte )16, 5u, "/home" ), payload );
    }

    [Fact]
    public void DataResponse_Version6_OptionalEofFlag()
    {
      // Type 103 is DATA: id, data string, then the optional version 6 end-of-file byte.
      byte[] wire = Wire( ( byte )103, 4u, new byte[] { 1, 2, 3 }, ( byte )1 );
      DataResponsePayload payload = Read( new DataResponsePayload { SFtp = new Session( 6 ) }, wire );
      Assert.Equal( new byte[] { 1, 2, 3 }, payload.Data );
      Assert.True( payload.EOF );

      // wire[..^1] drops the last byte, and without that byte EOF reads as false.
      Assert.False( Read( new DataResponsePayload { SFtp = new Session( 6 ) }, wire[ ..^1 ] ).EOF );
    }

    [Fact]
    public void Version_Version3ReplyWithoutExtensionsIsVersion2()
    {
      // Type 2 is VERSION. A reply of 3 with no extensions is read as Constants.SFtpVersion2,
      // while the reply that carries the versions extension stays 3.
      Assert.Equal( Constants.SFtpVersion2, Read( new VersionPayload(), Wire( ( byte )2, 3u ) ).Version );

      VersionPayload withExtension = Read( new VersionPayload(), Wire( ( byte )2, 3u, "versions", "2,3,4,5,6" ) );
      Assert.Equal( 3, withExtension.Version );
      Assert.Equal( "versions", Assert.Single( withExtension.Extensions ) );
      // The extension data keeps the raw bytes of the value.
      Assert.Equal( "2,3,4,5,6", Encoding.ASCII.GetString( withExtension.ExtensionData[ 0 ] ) );
    }
  }
}
