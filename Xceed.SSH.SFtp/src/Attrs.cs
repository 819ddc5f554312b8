/*
 * Reads and writes the attribute block of SFTP in the layout picked by Version, which must be set
 * before either call. Each value present is a non-null field, and ValidAttributeFlags derives the
 * flag set from those fields. On writing, GetWrittenFlags narrows that set to
 * ForcedValidAttributeFlags when given and to what the version carries; DoWrite then sends the
 * flags followed by each selected field in wire order. DoRead clears every value, reads the flags
 * and fills only the fields they name. Sizing runs DoWrite against Stream.Null, and FromSeconds
 * and ToSeconds convert times between local DateTime and Unix seconds.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

using Xceed.SSH.Core;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// The ATTRS block of SFTP, laid out for Version: up to 3 as in draft-ietf-secsh-filexfer-02
  /// (flags, size, uid/gid, permissions, atime/mtime as uint32, extended pairs), from 4 on as in
  /// draft-ietf-secsh-filexfer-13 (flags, type byte, size, owner/group, permissions, times as int64
  /// with optional nanoseconds, ACL, attrib-bits and, from 6, the further fields). Only the fields
  /// that the flags select are on the wire, in the draft's order.
  /// A value that is null is absent. A Size below zero and a time of DateTime.MinValue are the
  /// callers' marks for "unknown" and count as absent too. Times are local times; on the wire they
  /// are seconds since 1970-01-01 UTC.
  /// </summary>
  public class Attrs : SSHPayload
  {
    // What each version carries. Version 3's ACMODTIME is the AccessTime bit and stands for both
    // times; its UIDGID is UidGid.
    protected const SFtpConstants.ValidAttributeFlags FlagsV3 = ( SFtpConstants.ValidAttributeFlags.Size | SFtpConstants.ValidAttributeFlags.UidGid | SFtpConstants.ValidAttributeFlags.Permissions | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.Extended );
    /// <summary>
    /// Version 4 drops UidGid in favour of owner and group names, and adds the creation time, the
    /// ACL and nanosecond times.
    /// </summary>
    protected const SFtpConstants.ValidAttributeFlags FlagsV4 = ( SFtpConstants.ValidAttributeFlags.Size | SFtpConstants.ValidAttributeFlags.Permissions | SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.CreateTime | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.Acl | SFtpConstants.ValidAttributeFlags.OwnerGroup | SFtpConstants.ValidAttributeFlags.SubsecondTimes | SFtpConstants.ValidAttributeFlags.Extended );
    protected const SFtpConstants.ValidAttributeFlags FlagsV5 = ( FlagsV4 | SFtpConstants.ValidAttributeFlags.FileAttributes );
    /// <summary>
    /// Version 6 adds allocation size, text hint, MIME type, link count, untranslated name and the
    /// change time.
    /// </summary>
    protected const SFtpConstants.ValidAttributeFlags FlagsV6 = ( FlagsV5 | SFtpConstants.ValidAttributeFlags.AllocationSize | SFtpConstants.ValidAttributeFlags.TextHint | SFtpConstants.ValidAttributeFlags.MimeType | SFtpConstants.ValidAttributeFlags.LinkCount | SFtpConstants.ValidAttributeFlags.UntranslatedName | SFtpConstants.ValidAttributeFlags.ChangeTime );
    /// <summary>
    /// The four times; SubsecondTimes is kept only when at least one of them is on the wire.
    /// </summary>
    protected const SFtpConstants.ValidAttributeFlags TimeFlags = ( SFtpConstants.ValidAttributeFlags.AccessTime | SFtpConstants.ValidAttributeFlags.CreateTime | SFtpConstants.ValidAttributeFlags.ModifyTime | SFtpConstants.ValidAttributeFlags.ChangeTime );

    // POSIX file type bits of the permissions (S_IFMT and its values), the type's source up to
    // version 3.
    protected const uint S_IFMT = 0xF000;   // 0170000
    /// <summary>
    /// Each value is a whole four-bit type field, compared after masking with S_IFMT. S_IFBLK
    /// 0x6000 shares its bits with S_IFDIR and S_IFCHR, so a bit test would mistake a block device
    /// for a directory.
    /// </summary>
    protected const uint S_IFIFO = 0x1000;  // 0010000
    protected const uint S_IFCHR = 0x2000;  // 0020000
    protected const uint S_IFDIR = 0x4000;  // 0040000
    protected const uint S_IFBLK = 0x6000;  // 0060000
    protected const uint S_IFREG = 0x8000;  // 0100000
    protected const uint S_IFLNK = 0xA000;  // 0120000
    protected const uint S_IFSOCK = 0xC000; // 0140000

    /// <summary>
    /// The protocol version whose layout is read and written; 6 until a session stamps it.
    /// </summary>
    public int Version = Constants.SFtpVersion6;

    /// <summary>
    /// The item's type. Up to version 3 it is not on the wire: reading takes it from the
    /// permissions' file type bits (Unknown without permissions), and writing leaves it out.
    /// </summary>
    public SFtpConstants.ItemType Type;
    /// <summary>
    /// A negative size is neither flagged nor written, the same as null.
    /// </summary>
    public long? Size;
    /// <summary>
    /// POSIX permissions; those read from a server may include the file type bits.
    /// </summary>
    public uint? Permissions;
    /// <summary>
    /// Null or DateTime.MinValue leaves a time out. Up to version 3 only the access and modify
    /// times exist, and they travel together.
    /// </summary>
    public DateTime? AccessDateTime;
    public DateTime? CreateDateTime;
    public DateTime? ModifyDateTime;
    /// <summary>
    /// The attrib-bits (version 5 and later).
    /// </summary>
    public SFtpConstants.FileAttributeBits? FileAttributes;

    /// <summary>
    /// When set, these flags decide which fields are written (of those that have a value), in
    /// place of the flags of all the values present.
    /// </summary>
    public SFtpConstants.ValidAttributeFlags? ForcedValidAttributeFlags;

    /// <summary>
    /// The mask for FileAttributes. From version 6 on, DoWrite sends it after the bits and takes
    /// its Value, so it must be set then.
    /// </summary>
    protected SFtpConstants.FileAttributeBits? ValidFileAttributesInternal;
    /// <summary>
    /// Uid and Gid exist only in the version 3 layout. Either one sets UidGid, and a missing one is
    /// written as 0.
    /// </summary>
    protected int? UidInternal;
    protected int? GidInternal;
    /// <summary>
    /// Owner and group names replace Uid and Gid from version 4. Either one being non-null sets
    /// OwnerGroup, and both are written.
    /// </summary>
    protected string OwnerInternal;
    protected string GroupInternal;
    /// <summary>
    /// This field, the change time, text hint, MIME type, link count and untranslated name travel
    /// only from version 6.
    /// </summary>
    protected long? AllocationSizeInternal;
    protected DateTime? ChangeDateTimeInternal;
    /// <summary>
    /// The ACL's bytes, kept and sent as one SSH string without being parsed.
    /// </summary>
    protected byte[] AclInternal;
    protected byte? TextHintInternal;
    protected string MimeTypeInternal;
    protected int? LinkCountInternal;
    /// <summary>
    /// Raw bytes of the name, not decoded.
    /// </summary>
    protected byte[] UntranslatedNameInternal;
    /// <summary>
    /// Never null: Clear empties this list instead of replacing it, and Extended is flagged only
    /// while the list holds a pair.
    /// </summary>
    protected List<ExtensionPair> ExtensionsInternal = new List<ExtensionPair>();
    /// <summary>
    /// The times were received with their nanoseconds, so they are written back with them.
    /// </summary>
    protected bool SubsecondTimesInternal;

    public Attrs()
    {
    }

    /// <summary>
    /// The mask of the attribute bits that FileAttributes sets or clears (attrib-bits-valid, from
    /// version 6 on).
    /// </summary>
    public SFtpConstants.FileAttributeBits? ValidFileAttributes
    {
      get
      {
        return this.ValidFileAttributesInternal;
      }

      set
      {
        this.ValidFileAttributesInternal = value;
      }
    }

    /// <summary>
    /// The flags of the values present (those received, or set since), whatever the version.
    /// </summary>
    public SFtpConstants.ValidAttributeFlags ValidAttributeFlags
    {
      // Built from the values alone, whatever Version is; GetWrittenFlags then drops what the
      // version cannot carry.
      get
      {
        SFtpConstants.ValidAttributeFlags flags = SFtpConstants.ValidAttributeFlags.None;

        if( this.Size.HasValue && ( this.Size.Value >= 0 ) )
          flags |= SFtpConstants.ValidAttributeFlags.Size;
        if( this.UidInternal.HasValue || this.GidInternal.HasValue )
          flags |= SFtpConstants.ValidAttributeFlags.UidGid;
        if( ( this.OwnerInternal != null ) || ( this.GroupInternal != null ) )
          flags |= SFtpConstants.ValidAttributeFlags.OwnerGroup;
        if( this.Permissions.HasValue )
          flags |= SFtpConstants.ValidAttributeFlags.Permissions;
        if( Attrs.IsSet( this.AccessDateTime ) )
          flags |= SFtpConstants.ValidAttributeFlags.AccessTime;
        if( Attrs.IsSet( this.CreateDateTime ) )
          flags |= SFtpConstants.ValidAttributeFlags.CreateTime;
        if( Attrs.IsSet( this.ModifyDateTime ) )
          flags |= SFtpConstants.ValidAttributeFlags.ModifyTime;
        if( Attrs.IsSet( this.ChangeDateTimeInternal ) )
          flags |= SFtpConstants.ValidAttributeFlags.ChangeTime;
        // Nanoseconds are flagged only when a time is present, and only if they were received or
        // some time has a fraction of a second. A modify time of 12:00:00.5 leaves 5,000,000 ticks
        // past the second, so it sets the flag.
        if( ( ( flags & Attrs.TimeFlags ) != 0 )
            && ( this.SubsecondTimesInternal || Attrs.HasSubseconds( this.AccessDateTime ) || Attrs.HasSubseconds( this.CreateDateTime )
                 || Attrs.HasSubseconds( this.ModifyDateTime ) || Attrs.HasSubseconds( this.ChangeDateTimeInternal ) ) )
          flags |= SFtpConstants.ValidAttributeFlags.SubsecondTimes;
        if( this.AclInternal != null )
          flags |= SFtpConstants.ValidAttributeFlags.Acl;
        if( this.FileAttributes.HasValue )
          flags |= SFtpConstants.ValidAttributeFlags.FileAttributes;
        if( this.AllocationSizeInternal.HasValue )
          flags |= SFtpConstants.ValidAttributeFlags.AllocationSize;
        if( this.TextHintInternal.HasValue )
          flags |= SFtpConstants.ValidAttributeFlags.TextHint;
        if( this.MimeTypeInternal != null )
          flags |= SFtpConstants.ValidAttributeFlags.MimeType;
        if( this.LinkCountInternal.HasValue )
          flags |= SFtpConstants.ValidAttributeFlags.LinkCount;
        if( this.UntranslatedNameInternal != null )
          flags |= SFtpConstants.ValidAttributeFlags.UntranslatedName;
        if( this.ExtensionsInternal.Count > 0 )
          flags |= SFtpConstants.ValidAttributeFlags.Extended;

        return flags;
      }
    }

    /// <summary>
    /// A null attrs takes no room.
    /// </summary>
    public static int GetSize( Attrs attrs )
    {
      return ( attrs == null ) ? 0 : attrs.GetCurrentSize();
    }

    /// <summary>
    /// Forgets every value and the forced flags; Version stays.
    /// </summary>
    public void Clear()
    {
      // Type goes back to None, which DoWrite sends as Unknown from version 4 on.
      this.Type = SFtpConstants.ItemType.None;
      this.Size = null;
      this.Permissions = null;
      this.AccessDateTime = null;
      this.CreateDateTime = null;
      this.ModifyDateTime = null;
      this.FileAttributes = null;
      this.ForcedValidAttributeFlags = null;
      this.ValidFileAttributesInternal = null;
      this.UidInternal = null;
      this.GidInternal = null;
      this.OwnerInternal = null;
      this.GroupInternal = null;
      this.AllocationSizeInternal = null;
      this.ChangeDateTimeInternal = null;
      this.AclInternal = null;
      this.TextHintInternal = null;
      this.MimeTypeInternal = null;
      this.LinkCountInternal = null;
      this.UntranslatedNameInternal = null;
      this.ExtensionsInternal.Clear();
      this.SubsecondTimesInternal = false;
    }

    /// <summary>
    /// Traces a warning for each forced flag whose field will not be written: because it has no
    /// value, or because Version does not carry it.
    /// </summary>
    public void Validate( ISSHTraceWriter traceWriter )
    {
      // Without a trace writer or forced flags there is nothing to report.
      if( ( traceWriter == null ) || !this.ForcedValidAttributeFlags.HasValue )
        return;

      // SubsecondTimes is set aside because GetWrittenFlags lets it through with no value behind
      // it.
      SFtpConstants.ValidAttributeFlags forced = this.ForcedValidAttributeFlags.Value & ~SFtpConstants.ValidAttributeFlags.SubsecondTimes;
      SFtpConstants.ValidAttributeFlags missing = forced & ~this.ValidAttributeFlags;
      // Missing flags are left out here so that each flag is reported once. At version 3, forcing
      // CreateTime with no creation time reports it as missing; forcing it with one reports it as
      // not carried.
      SFtpConstants.ValidAttributeFlags unsupported = forced & ~missing & ~Attrs.GetSupportedFlags( this.Version );

      if( missing != SFtpConstants.ValidAttributeFlags.None )
        traceWriter.WriteLine( "Attrs.Validate(): warning: the forced attribute flags ask for '{0}', which has no value and is not sent.", missing );

      if( unsupported != SFtpConstants.ValidAttributeFlags.None )
        traceWriter.WriteLine( "Attrs.Validate(): warning: the forced attribute flags ask for '{0}', which SFtp version {1} does not carry.", unsupported, this.Version );
    }

    public override string ToString()
    {
      StringBuilder text = new StringBuilder();

      // Flags are those of the values present, not those that would be written.
      text.AppendFormat( "Version={0} Type={1} Flags='{2}'", this.Version, this.Type, this.ValidAttributeFlags );
      if( this.ForcedValidAttributeFlags.HasValue )
        text.AppendFormat( " Forced='{0}'", this.ForcedValidAttributeFlags.Value );
      if( this.Size.HasValue )
        text.AppendFormat( " Size={0}", this.Size.Value );
      if( this.Permissions.HasValue )
        text.AppendFormat( " Permissions=0{0}", Convert.ToString( ( long )this.Permissions.Value, 8 ) );
      if( this.UidInternal.HasValue || this.GidInternal.HasValue )
        text.AppendFormat( " Uid={0} Gid={1}", this.UidInternal, this.GidInternal );
      if( ( this.OwnerInternal != null ) || ( this.GroupInternal != null ) )
        text.AppendFormat( " Owner={0} Group={1}", this.OwnerInternal, this.GroupInternal );
      // AppendTime shows any time that has a value, in UTC, including DateTime.MinValue, which is
      // not sent.
      Attrs.AppendTime( text, "Access", this.AccessDateTime );
      Attrs.AppendTime( text, "Create", this.CreateDateTime );
      Attrs.AppendTime( text, "Modify", this.ModifyDateTime );
      Attrs.AppendTime( text, "Change", this.ChangeDateTimeInternal );
      if( this.FileAttributes.HasValue )
        text.AppendFormat( " FileAttributes='{0}' Valid='{1}'", this.FileAttributes.Value, this.ValidFileAttributes );

      return text.ToString();
    }

    protected override int DoGetCurrentSize()
    {
      // Sizing writes nowhere, so size and layout cannot disagree.
      return this.DoWrite( Stream.Null );
    }

    protected override void DoRead( Stream stream, ref int count )
    {
      // The layout follows the Version set before the call; Clear does not touch it.
      int version = this.Version;

      // Clearing first leaves null every field that the incoming flags do not name, so nothing
      // from an earlier read survives.
      this.Clear();

      SFtpConstants.ValidAttributeFlags flags = ( SFtpConstants.ValidAttributeFlags )SSHUInt32.Read( stream, ref count );

      if( version <= Constants.SFtpVersion3 )
      {
        if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Size ) )
          this.Size = SSHUInt64.Read( stream, ref count );

        if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.UidGid ) )
        {
          this.UidInternal = SSHUInt32.Read( stream, ref count );
          this.GidInternal = SSHUInt32.Read( stream, ref count );
        }

        if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Permissions ) )
          this.Permissions = ( uint )SSHUInt32.Read( stream, ref count );

        // ACMODTIME: both times, unsigned 32-bit seconds.
        if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.AccessTime ) )
        {
          // Read as uint so that seconds past 2^31 stay positive: 0x80000000 becomes 2147483648,
          // which is 2038-01-19 03:14:08 UTC. Version 3 has no nanoseconds.
          this.AccessDateTime = Attrs.FromSeconds( ( uint )SSHUInt32.Read( stream, ref count ), 0 );
          this.ModifyDateTime = Attrs.FromSeconds( ( uint )SSHUInt32.Read( stream, ref count ), 0 );
        }

        if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Extended ) )
          this.ReadExtensions( stream, ref count );

        // The type comes from the permissions: 040755 masks to 0x4000, which is a Directory.
        this.Type = this.Permissions.HasValue ? Attrs.ToItemType( this.Permissions.Value ) : SFtpConstants.ItemType.Unknown;

        return;
      }

      // Bits outside the version's set are dropped, and no field is read for them.
      flags &= Attrs.GetSupportedFlags( version );
      // One flag governs all four times: when it is set, each present time is followed by a uint32
      // of nanoseconds.
      bool subseconds = Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.SubsecondTimes );

      // From version 4 on the type byte is always there, whatever the flags.
      this.Type = ( SFtpConstants.ItemType )SSHByte.Read( stream, ref count );

      // The fields below follow the draft's order, which DoWrite repeats; reading them in any
      // other order would misplace every later field.
      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Size ) )
        this.Size = SSHUInt64.Read( stream, ref count );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.AllocationSize ) )
        this.AllocationSizeInternal = SSHUInt64.Read( stream, ref count );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.OwnerGroup ) )
      {
        this.OwnerInternal = SSHString.Read( stream, Encoding.UTF8, ref count );
        this.GroupInternal = SSHString.Read( stream, Encoding.UTF8, ref count );
      }

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Permissions ) )
        this.Permissions = ( uint )SSHUInt32.Read( stream, ref count );

      this.AccessDateTime = Attrs.ReadTime( stream, flags, SFtpConstants.ValidAttributeFlags.AccessTime, subseconds, ref count );
      this.CreateDateTime = Attrs.ReadTime( stream, flags, SFtpConstants.ValidAttributeFlags.CreateTime, subseconds, ref count );
      this.ModifyDateTime = Attrs.ReadTime( stream, flags, SFtpConstants.ValidAttributeFlags.ModifyTime, subseconds, ref count );
      this.ChangeDateTimeInternal = Attrs.ReadTime( stream, flags, SFtpConstants.ValidAttributeFlags.ChangeTime, subseconds, ref count );
      // Remembered so that writing back keeps the nanoseconds fields even when every fraction read
      // was zero.
      this.SubsecondTimesInternal = subseconds;

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Acl ) )
        SSHString.Read( stream, ref this.AclInternal, ref count );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.FileAttributes ) )
      {
        this.FileAttributes = ( SFtpConstants.FileAttributeBits )SSHUInt32.Read( stream, ref count );
        // attrib-bits-valid follows attrib-bits only from version 6.
        if( version >= Constants.SFtpVersion6 )
          this.ValidFileAttributesInternal = ( SFtpConstants.FileAttributeBits )SSHUInt32.Read( stream, ref count );
      }

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.TextHint ) )
        this.TextHintInternal = SSHByte.Read( stream, ref count );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.MimeType ) )
        this.MimeTypeInternal = SSHString.Read( stream, Encoding.UTF8, ref count );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.LinkCount ) )
        this.LinkCountInternal = SSHUInt32.Read( stream, ref count );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.UntranslatedName ) )
        SSHString.Read( stream, ref this.UntranslatedNameInternal, ref count );

      // Extensions come last in every version.
      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Extended ) )
        this.ReadExtensions( stream, ref count );
    }

    protected override int DoWrite( Stream stream )
    {
      // These flags name only fields that have a value, so each Value taken below is present.
      SFtpConstants.ValidAttributeFlags flags = this.GetWrittenFlags();
      int size = 0;

      if( this.Version <= Constants.SFtpVersion3 )
      {
        // Version 3 has one bit for both times. A modify time alone is sent under the AccessTime
        // bit, and ModifyTime itself never goes on the wire.
        SFtpConstants.ValidAttributeFlags wireFlags = flags & ~SFtpConstants.ValidAttributeFlags.ModifyTime;
        if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.ModifyTime ) )
          wireFlags |= SFtpConstants.ValidAttributeFlags.AccessTime;

        size += SSHUInt32.Write( ( int )wireFlags, stream );

        if( Attrs.Has( wireFlags, SFtpConstants.ValidAttributeFlags.Size ) )
          size += SSHUInt64.Write( this.Size.Value, stream );

        if( Attrs.Has( wireFlags, SFtpConstants.ValidAttributeFlags.UidGid ) )
        {
          // A missing uid or gid is written as 0, since both are sent together.
          size += SSHUInt32.Write( this.UidInternal.GetValueOrDefault(), stream );
          size += SSHUInt32.Write( this.GidInternal.GetValueOrDefault(), stream );
        }

        if( Attrs.Has( wireFlags, SFtpConstants.ValidAttributeFlags.Permissions ) )
          size += SSHUInt32.Write( ( int )this.Permissions.Value, stream );

        // ACMODTIME carries both times: one that has no value takes the other's.
        if( Attrs.Has( wireFlags, SFtpConstants.ValidAttributeFlags.AccessTime ) )
        {
          // At least one of the two times is set, because the flag was raised only for a set time;
          // with only a modify time, both fields carry it.
          DateTime accessTime = Attrs.IsSet( this.AccessDateTime ) ? this.AccessDateTime.Value : this.ModifyDateTime.Value;
          DateTime modifyTime = Attrs.IsSet( this.ModifyDateTime ) ? this.ModifyDateTime.Value : this.AccessDateTime.Value;
          uint nanoseconds;

          // Clamped to the uint32 range: times before 1970 become 0, and times after 2106-02-07
          // 06:28:15 UTC become uint.MaxValue. The nanoseconds are dropped. The cast through uint
          // keeps the bit pattern for the int that SSHUInt32.Write takes.
          size += SSHUInt32.Write( ( int )( uint )Math.Clamp( Attrs.ToSeconds( accessTime, out nanoseconds ), 0, uint.MaxValue ), stream );
          size += SSHUInt32.Write( ( int )( uint )Math.Clamp( Attrs.ToSeconds( modifyTime, out nanoseconds ), 0, uint.MaxValue ), stream );
        }

        if( Attrs.Has( wireFlags, SFtpConstants.ValidAttributeFlags.Extended ) )
          size += this.WriteExtensions( stream );

        return size;
      }

      bool subseconds = Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.SubsecondTimes );
      // None is no protocol type.
      SFtpConstants.ItemType type = ( this.Type == SFtpConstants.ItemType.None ) ? SFtpConstants.ItemType.Unknown : this.Type;

      size += SSHUInt32.Write( ( int )flags, stream );
      // The type byte goes after the flags whether or not any field follows.
      size += SSHByte.Write( ( byte )type, stream );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Size ) )
        size += SSHUInt64.Write( this.Size.Value, stream );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.AllocationSize ) )
        size += SSHUInt64.Write( this.AllocationSizeInternal.Value, stream );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.OwnerGroup ) )
      {
        size += SSHString.Write( this.OwnerInternal, Encoding.UTF8, stream );
        size += SSHString.Write( this.GroupInternal, Encoding.UTF8, stream );
      }

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Permissions ) )
        size += SSHUInt32.Write( ( int )this.Permissions.Value, stream );

      // Each time writes nothing if its flag is off. Otherwise it writes its seconds as a uint64,
      // followed by a uint32 of nanoseconds when subseconds is set.
      size += Attrs.WriteTime( stream, flags, SFtpConstants.ValidAttributeFlags.AccessTime, this.AccessDateTime, subseconds );
      size += Attrs.WriteTime( stream, flags, SFtpConstants.ValidAttributeFlags.CreateTime, this.CreateDateTime, subseconds );
      size += Attrs.WriteTime( stream, flags, SFtpConstants.ValidAttributeFlags.ModifyTime, this.ModifyDateTime, subseconds );
      size += Attrs.WriteTime( stream, flags, SFtpConstants.ValidAttributeFlags.ChangeTime, this.ChangeDateTimeInternal, subseconds );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Acl ) )
        size += SSHString.Write( this.AclInternal, stream );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.FileAttributes ) )
      {
        size += SSHUInt32.Write( ( int )this.FileAttributes.Value, stream );
        // Versions 4 and 5 send the bits without a mask.
        if( this.Version >= Constants.SFtpVersion6 )
          size += SSHUInt32.Write( ( int )this.ValidFileAttributes.Value, stream );
      }

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.TextHint ) )
        size += SSHByte.Write( this.TextHintInternal.Value, stream );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.MimeType ) )
        size += SSHString.Write( this.MimeTypeInternal, Encoding.UTF8, stream );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.LinkCount ) )
        size += SSHUInt32.Write( this.LinkCountInternal.Value, stream );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.UntranslatedName ) )
        size += SSHString.Write( this.UntranslatedNameInternal, stream );

      if( Attrs.Has( flags, SFtpConstants.ValidAttributeFlags.Extended ) )
        size += this.WriteExtensions( stream );

      return size;
    }

    /// <summary>
    /// The flags of the fields that go on the wire: the forced ones that have a value, or else all
    /// those that have one; then only what Version carries. Nanoseconds go with the times when
    /// asked for or known.
    /// </summary>
    protected SFtpConstants.ValidAttributeFlags GetWrittenFlags()
    {
      SFtpConstants.ValidAttributeFlags flags = this.ValidAttributeFlags;

      if( this.ForcedValidAttributeFlags.HasValue )
        flags = this.ForcedValidAttributeFlags.Value & ( flags | SFtpConstants.ValidAttributeFlags.SubsecondTimes );

      // Then only what the version carries is kept; at version 3 this also removes SubsecondTimes,
      // which FlagsV3 lacks.
      flags &= Attrs.GetSupportedFlags( this.Version );

      // Without any time, a nanoseconds flag would announce fields that never follow.
      if( ( flags & Attrs.TimeFlags ) == 0 )
        flags &= ~SFtpConstants.ValidAttributeFlags.SubsecondTimes;

      return flags;
    }

    protected void ReadExtensions( Stream stream, ref int count )
    {
      // A count, then that many pairs appended to the list; a count of zero or below reads none.
      int extensionCount = SSHUInt32.Read( stream, ref count );

      for( int i = 0; i < extensionCount; i++ )
      {
        ExtensionPair extension = new ExtensionPair();
        extension.ReadPayload( stream, ref count );
        this.ExtensionsInternal.Add( extension );
      }
    }

    protected int WriteExtensions( Stream stream )
    {
      // The list's size goes first, then each pair; the total bytes are returned.
      int size = SSHUInt32.Write( this.ExtensionsInternal.Count, stream );

      foreach( ExtensionPair extension in this.ExtensionsInternal )
      {
        size += extension.WritePayload( stream );
      }

      return size;
    }

    protected static SFtpConstants.ValidAttributeFlags GetSupportedFlags( int version )
    {
      // Any version above 5 gets the version 6 set, and any version up to 3 gets the version 3
      // set.
      if( version <= Constants.SFtpVersion3 )
        return Attrs.FlagsV3;

      if( version == 4 )
        return Attrs.FlagsV4;

      if( version == 5 )
        return Attrs.FlagsV5;

      return Attrs.FlagsV6;
    }

    protected static SFtpConstants.ItemType ToItemType( uint permissions )
    {
      // Only the type field counts: 0100644 masks to 0x8000, a RegularFile, and a type not listed
      // gives Unknown.
      switch( permissions & Attrs.S_IFMT )
      {
        case Attrs.S_IFREG:
          return SFtpConstants.ItemType.RegularFile;
        case Attrs.S_IFDIR:
          return SFtpConstants.ItemType.Directory;
        case Attrs.S_IFLNK:
          return SFtpConstants.ItemType.Symlink;
        case Attrs.S_IFSOCK:
          return SFtpConstants.ItemType.Socket;
        case Attrs.S_IFCHR:
          return SFtpConstants.ItemType.CharDevice;
        case Attrs.S_IFBLK:
          return SFtpConstants.ItemType.BlockDevice;
        case Attrs.S_IFIFO:
          return SFtpConstants.ItemType.Fifo;
        default:
          return SFtpConstants.ItemType.Unknown;
      }
    }

    protected static DateTime? ReadTime( Stream stream, SFtpConstants.ValidAttributeFlags flags, SFtpConstants.ValidAttributeFlags flag, bool subseconds, ref int count )
    {
      // An absent time reads nothing and stays null.
      if( !Attrs.Has( flags, flag ) )
        return null;

      // Stored in a long, so a negative count means a time before 1970.
      long seconds = SSHUInt64.Read( stream, ref count );
      uint nanoseconds = subseconds ? ( uint )SSHUInt32.Read( stream, ref count ) : 0;

      return Attrs.FromSeconds( seconds, nanoseconds );
    }

    protected static int WriteTime( Stream stream, SFtpConstants.ValidAttributeFlags flags, SFtpConstants.ValidAttributeFlags flag, DateTime? value, bool subseconds )
    {
      if( !Attrs.Has( flags, flag ) )
        return 0;

      uint nanoseconds;
      // The flag is raised only for a set time, so value has a value here.
      int size = SSHUInt64.Write( Attrs.ToSeconds( value.Value, out nanoseconds ), stream );

      if( subseconds )
        size += SSHUInt32.Write( ( int )nanoseconds, stream );

      return size;
    }

    /// <summary>
    /// Seconds since 1970-01-01 UTC to a local time; out of DateTime's range, its ends.
    /// </summary>
    protected static DateTime FromSeconds( long seconds, uint nanoseconds )
    {
      // 621,355,968,000,000,000 ticks from year 1 to 1970.
      long epochTicks = DateTime.UnixEpoch.Ticks;
      // 253,402,300,799 seconds, the last whole second before DateTime.MaxValue; minSeconds below
      // is -62,135,596,800.
      long maxSeconds = ( DateTime.MaxValue.Ticks - epochTicks ) / TimeSpan.TicksPerSecond;
      long minSeconds = -epochTicks / TimeSpan.TicksPerSecond;

      // Out-of-range seconds return the ends themselves, without conversion to local time.
      // DateTime.MinValue then counts as no time at all.
      if( seconds > maxSeconds )
        return DateTime.MaxValue;

      if( seconds < minSeconds )
        return DateTime.MinValue;

      // Nanoseconds past a whole second wrap, and parts below 100 ns are dropped: 1,500,000,000
      // becomes 500,000,000, which is 5,000,000 ticks.
      long ticks = epochTicks + ( seconds * TimeSpan.TicksPerSecond ) + ( ( nanoseconds % 1000000000 ) / 100 );

      // The cap covers the last second, where the fraction could pass DateTime.MaxValue; the UTC
      // result is then turned into local time.
      return new DateTime( Math.Min( ticks, DateTime.MaxValue.Ticks ), DateTimeKind.Utc ).ToLocalTime();
    }

    /// <summary>
    /// A time (Local or Unspecified taken as local) to whole seconds since 1970-01-01 UTC, rounded
    /// down, and the nanoseconds past them.
    /// </summary>
    protected static long ToSeconds( DateTime value, out uint nanoseconds )
    {
      // A Utc value is used as is.
      long ticks = value.ToUniversalTime().Ticks - DateTime.UnixEpoch.Ticks;
      long seconds = ticks / TimeSpan.TicksPerSecond;
      long rest = ticks % TimeSpan.TicksPerSecond;

      // Division truncates toward zero, so negative ticks are moved down to the floor. For -1.5 s,
      // -15,000,000 ticks first give -1 s and -5,000,000, then -2 s and 5,000,000, which is
      // 500,000,000 ns.
      if( rest < 0 )
      {
        seconds--;
        rest += TimeSpan.TicksPerSecond;
      }

      // One tick is 100 ns, so this is at most 999,999,900.
      nanoseconds = ( uint )( rest * 100 );

      return seconds;
    }

    protected static bool Has( SFtpConstants.ValidAttributeFlags flags, SFtpConstants.ValidAttributeFlags flag )
    {
      return ( ( flags & flag ) != 0 );
    }

    protected static bool IsSet( DateTime? value )
    {
      return ( value.HasValue && ( value.Value != DateTime.MinValue ) );
    }

    protected static bool HasSubseconds( DateTime? value )
    {
      return ( Attrs.IsSet( value ) && ( ( value.Value.Ticks % TimeSpan.TicksPerSecond ) != 0 ) );
    }

    protected static void AppendTime( StringBuilder text, string name, DateTime? value )
    {
      // Printed in UTC with all seven fraction digits and a Z.
      if( value.HasValue )
        text.AppendFormat( " {0}={1}", name, value.Value.ToUniversalTime().ToString( "yyyy-MM-dd HH:mm:ss.fffffffZ" ) );
    }
  }
}
