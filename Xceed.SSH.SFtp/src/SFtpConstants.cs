using System;

namespace Xceed.SSH.SFtp
{
  /// <summary>
  /// SFTP protocol numbers. Version 3 values follow draft-ietf-secsh-filexfer-02, later ones
  /// draft-ietf-secsh-filexfer-13. Where the code uses two names for one value, the protocol's name
  /// holds the value and the other is an alias of it.
  /// </summary>
  public class SFtpConstants
  {
    /// <summary>
    /// Packet type numbers; the payload classes' PacketType constants carry the same values. The
    /// names are those shown in traces.
    /// </summary>
    public enum PacketType : byte
    {
      SSH_FXP_INIT = 1,
      SSH_FXP_VERSION = 2,
      SSH_FXP_OPEN = 3,
      SSH_FXP_CLOSE = 4,
      SSH_FXP_READ = 5,
      SSH_FXP_WRITE = 6,
      SSH_FXP_FSTAT = 8,
      SSH_FXP_SETSTAT = 9,
      SSH_FXP_OPENDIR = 11,
      SSH_FXP_READDIR = 12,
      SSH_FXP_REMOVE = 13,
      SSH_FXP_MKDIR = 14,
      SSH_FXP_RMDIR = 15,
      SSH_FXP_REALPATH = 16,
      SSH_FXP_STAT = 17,
      SSH_FXP_RENAME = 18,
      SSH_FXP_STATUS = 101,
      SSH_FXP_HANDLE = 102,
      SSH_FXP_DATA = 103,
      SSH_FXP_NAME = 104,
      SSH_FXP_ATTRS = 105,
      SSH_FXP_EXTENDED = 200
    }

    /// <summary>
    /// The packet types that SFtp registers for reception.
    /// </summary>
    public enum SFtpPayloadTypes : byte
    {
      SSH_FXP_INIT = PacketType.SSH_FXP_INIT,
      SSH_FXP_VERSION = PacketType.SSH_FXP_VERSION,
      SSH_FXP_STATUS = PacketType.SSH_FXP_STATUS,
      SSH_FXP_HANDLE = PacketType.SSH_FXP_HANDLE,
      SSH_FXP_DATA = PacketType.SSH_FXP_DATA,
      SSH_FXP_NAME = PacketType.SSH_FXP_NAME,
      SSH_FXP_ATTRS = PacketType.SSH_FXP_ATTRS
    }

    public enum ProtocolVersion
    {
      v3 = 3,
      v6 = 6
    }

    /// <summary>
    /// Versions as they appear in the 'versions' extension and in 'version-select'.
    /// </summary>
    public class ProtocolVersionAsStrings
    {
      public const string v6 = "6";
    }

    public class ExtensionNames
    {
      /// <summary>
      /// The server's list of supported versions, comma-separated ASCII.
      /// </summary>
      public const string VERSIONS = "versions";
    }

    /// <summary>
    /// SSH_FXP_STATUS codes.
    /// </summary>
    public enum StatusResponse
    {
      SSH_FX_OK = 0,
      SSH_FX_EOF = 1,
      SSH_FX_NO_SUCH_FILE = 2,
      /// <summary>
      /// SSH_FX_OP_UNSUPPORTED: the server can't do what was asked, e.g. a share mode.
      /// </summary>
      OperationUnsupported = 8,
      SSH_FX_NO_SUCH_PATH = 10,

      NoSuchFile = SSH_FX_NO_SUCH_FILE,
      NoSuchPath = SSH_FX_NO_SUCH_PATH
    }

    /// <summary>
    /// The valid-attribute flags of an ATTRS block, with the values of version 4 and later. Version
    /// 3 has UidGid (0x2) and ACMODTIME (0x8, one flag for both times); Attrs maps AccessTime and
    /// ModifyTime to it.
    /// </summary>
    [Flags]
    public enum ValidAttributeFlags : uint
    {
      None = 0,
      Size = 0x00000001,
      UidGid = 0x00000002,
      Permissions = 0x00000004,
      AccessTime = 0x00000008,
      CreateTime = 0x00000010,
      ModifyTime = 0x00000020,
      Acl = 0x00000040,
      OwnerGroup = 0x00000080,
      SubsecondTimes = 0x00000100,
      FileAttributes = 0x00000200,
      AllocationSize = 0x00000400,
      TextHint = 0x00000800,
      MimeType = 0x00001000,
      LinkCount = 0x00002000,
      UntranslatedName = 0x00004000,
      ChangeTime = 0x00008000,
      Extended = 0x80000000,

      // Times go out as 64-bit seconds from version 4 on; asking for them with their sub-second
      // part is what these names add.
      AccessTime64Bits = SubsecondTimes,
      CreateTime64Bits = SubsecondTimes,
      ModifyTime64Bits = SubsecondTimes
    }

    /// <summary>
    /// The type byte of an ATTRS block. None is no protocol value: a new, not yet filled Attrs.
    /// None and Unknown both mean that the item does not exist yet.
    /// </summary>
    public enum ItemType : byte
    {
      None = 0,
      RegularFile = 1,
      Directory = 2,
      Symlink = 3,
      Unknown = 5,
      Socket = 6,
      CharDevice = 7,
      BlockDevice = 8,
      Fifo = 9,

      File = RegularFile,
      Folder = Directory
    }

    /// <summary>
    /// The attrib-bits of an ATTRS block (version 5 and later).
    /// </summary>
    [Flags]
    public enum FileAttributeBits : uint
    {
      ReadOnly = 0x00000001,
      System = 0x00000002,
      Hidden = 0x00000004,
      Archive = 0x00000010,
      Encrypted = 0x00000020,
      Compressed = 0x00000040,
      SparseFile = 0x00000080
    }

    /// <summary>
    /// The desired-access mask of SSH_FXP_OPEN (version 6).
    /// </summary>
    [Flags]
    public enum AccessFlags : uint
    {
      ACE4_READ_DATA = 0x00000001,
      ACE4_WRITE_DATA = 0x00000002,
      /// <summary>
      /// ACE4_APPEND_DATA.
      /// </summary>
      AppendData = 0x00000004,
      ACE4_READ_NAMED_ATTRS = 0x00000008,
      ACE4_WRITE_NAMED_ATTRS = 0x00000010,
      ACE4_READ_ATTRIBUTES = 0x00000080,
      ACE4_WRITE_ATTRIBUTES = 0x00000100,
      ACE4_READ_ACL = 0x00020000,
      ACE4_WRITE_ACL = 0x00040000,
      ACE4_WRITE_OWNER = 0x00080000,

      ReadData = ACE4_READ_DATA,
      WriteData = ACE4_WRITE_DATA,
      ReadAttributes = ACE4_READ_ATTRIBUTES,
      WriteAttributes = ACE4_WRITE_ATTRIBUTES
    }

    /// <summary>
    /// The flags of SSH_FXP_OPEN (version 6): a disposition in the low three bits, then single
    /// bits.
    /// </summary>
    [Flags]
    public enum OpenFileFlags : uint
    {
      SSH_FXF_ACCESS_DISPOSITION = 0x00000007,
      SSH_FXF_CREATE_NEW = 0x00000000,
      SSH_FXF_CREATE_TRUNCATE = 0x00000001,
      /// <summary>
      /// SSH_FXF_OPEN_EXISTING.
      /// </summary>
      OpenExisting = 0x00000002,
      SSH_FXF_OPEN_OR_CREATE = 0x00000003,
      SSH_FXF_TRUNCATE_EXISTING = 0x00000004,
      SSH_FXF_APPEND_DATA = 0x00000008,
      SSH_FXF_APPEND_DATA_ATOMIC = 0x00000010,
      /// <summary>
      /// SSH_FXF_BLOCK_READ, SSH_FXF_BLOCK_WRITE, SSH_FXF_BLOCK_DELETE.
      /// </summary>
      DenyRead = 0x00000040,
      DenyWrite = 0x00000080,
      DenyDelete = 0x00000100,

      CreateTruncate = SSH_FXF_CREATE_TRUNCATE,
      OpenOrCreate = SSH_FXF_OPEN_OR_CREATE,
      AppendData = SSH_FXF_APPEND_DATA
    }

    /// <summary>
    /// The pflags of SSH_FXP_OPEN up to version 3.
    /// </summary>
    [Flags]
    public enum OpenFileFlagsV3 : uint
    {
      SSH_FXF_READ = 0x00000001,
      SSH_FXF_WRITE = 0x00000002,
      SSH_FXF_APPEND = 0x00000004,
      SSH_FXF_CREAT = 0x00000008,
      SSH_FXF_TRUNC = 0x00000010,
      SSH_FXF_EXCL = 0x00000020
    }

    /// <summary>
    /// The flags of SSH_FXP_RENAME (version 6).
    /// </summary>
    [Flags]
    public enum RenameFlags : uint
    {
      /// <summary>
      /// SSH_FXF_RENAME_OVERWRITE.
      /// </summary>
      Overwrite = 0x00000001,
      /// <summary>
      /// SSH_FXF_RENAME_NATIVE.
      /// </summary>
      Native = 0x00000004
    }

    /// <summary>
    /// The control byte of SSH_FXP_REALPATH (version 6).
    /// </summary>
    public enum RealPathControl : byte
    {
      /// <summary>
      /// SSH_FXP_REALPATH_NO_CHECK: the path only, whether it exists or not.
      /// </summary>
      ReturnsAbsPathNoControls = 0x01,
      /// <summary>
      /// The attributes of the path if it exists; a type of Unknown if not.
      /// </summary>
      SSH_FXP_REALPATH_STAT_IF = 0x02,

      ControlsResultsInTypeAndAttrs = SSH_FXP_REALPATH_STAT_IF
    }
  }
}
