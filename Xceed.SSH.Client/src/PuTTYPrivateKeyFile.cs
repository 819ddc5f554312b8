/*
 * Loads a PuTTY version-2 private key file, decrypting the private block with a passphrase when
 * the file names a cipher and checking the file's MAC before turning the blocks into key payload
 * objects. Read parses the key-type line, then reads "Header: value" lines until one fails to
 * parse, decoding the base64 public and private blocks as they appear. DecryptData derives a
 * cipher key from the passphrase with SHA-1 and decrypts in place, VerifyPrivateMac recomputes a
 * keyed hash over the parsed fields, and CreateKeyData builds DSS or RSA payloads. Every stream
 * Read starts with Reset, which zeros the old private bytes; Dispose and the finalizer call Reset
 * too.
 */
using System;
using System.IO;
using System.Text;
using System.Security.Cryptography;

using Xceed.SSH.Core;
using Xceed.SSH.Protocols;
using Xceed.FileSystem;

namespace Xceed.SSH.Client
{
  public class PuTTYPrivateKeyFile : ISSHPublicKeyAuthenticationData, ISSHPublicKeyAuthenticationDataSource, IDisposable
  {
    #region private data

    #region public constants

    public const string KeyTypeHeaderString = @"PuTTY-User-Key-File-2";
    public const string EncryptionHeaderString = @"Encryption";
    public const string CommentHeaderString = @"Comment";
    public const string PublicLinesHeaderString = @"Public-Lines";
    public const string PrivateLinesHeaderString = @"Private-Lines";
    public const string PrivateMacHeaderString = @"Private-MAC";
    public const char HeaderTagDelimiterChar = ':';

    #endregion


    /// <summary>
    /// Factory that DecryptData asks for the cipher; when it is null, a
    /// DefaultSSHEncryptionAlgorithmFactory is created for that call.
    /// </summary>
    protected ISSHEncryptionAlgorithmFactory EncryptionAlgorithmFactoryInternal;
    protected SshPublicKeyPayload PublicKeyDataInternal;
    protected SshPrivateKeyPayload PrivateKeyDataInternal;
    protected string EncryptionStringInternal;
    protected string PublicKeyAlgorithmStringInternal;
    protected string CommentStringInternal;
    /// <summary>
    /// Base64-decoded public block; the private block below is decrypted in place, so after Read it
    /// holds plaintext key material until Reset clears it.
    /// </summary>
    protected byte[] RawPublicKeyInternal;
    protected byte[] RawPrivateKeyInternal;
    /// <summary>
    /// The Private-MAC value as hex text straight from the file; it is compared ignoring case.
    /// </summary>
    protected string RawPrivateMacInternal;

    /// <summary>
    /// ASCII text hashed together with the passphrase to form the MAC key.
    /// </summary>
    protected const string MacKeyHeader = @"putty-private-key-file-mac-key";

    public const int Base64DecoderBufferSize = 8192;

    #endregion

    public PuTTYPrivateKeyFile()
    {
      Reset();
    }

    /// <summary>
    /// The reading constructors go straight to Read; a null file or stream leaves every field at
    /// its default value.
    /// </summary>
    public PuTTYPrivateKeyFile( AbstractFile file )
    {
      Read( file );
    }

    public PuTTYPrivateKeyFile( AbstractFile file, string passphrase )
    {
      Read( file, passphrase );
    }

    public PuTTYPrivateKeyFile( AbstractFile file, byte[] passphrase )
    {
      Read( file, passphrase );
    }

    public PuTTYPrivateKeyFile( Stream stream )
    {
      Read( stream );
    }

    public PuTTYPrivateKeyFile( Stream stream, string passphrase )
    {
      Read( stream, passphrase );
    }

    public PuTTYPrivateKeyFile( Stream stream, byte[] passphrase )
    {
      Read( stream, passphrase );
    }


    #region private methods

    private void Initialize()
    {
      Reset();
    }

    #endregion

    #region Finalizer

    ~PuTTYPrivateKeyFile()
    {
      Dispose( false );
    }

    #endregion


    #region IDisposable Members

    public void Dispose()
    {
      this.Dispose( true );
      GC.SuppressFinalize( this );
    }

    /// <summary>
    /// Both explicit disposal and finalization only call Reset; explicitDispose is not consulted.
    /// </summary>
    protected virtual void Dispose( bool explicitDispose )
    {
      Reset();
    }

    #endregion


    /// <summary>
    /// Zeros the private bytes before dropping the reference, so the decrypted key does not stay in
    /// that array, and disposes the private payload. Then every field returns to its empty state:
    /// strings become empty, while arrays, payloads, the MAC and the factory become null.
    /// </summary>
    public void Reset()
    {
      if( RawPrivateKeyInternal != null )
      {
        System.Array.Clear( RawPrivateKeyInternal, 0, RawPrivateKeyInternal.Length );
      }

      if( PrivateKeyDataInternal != null )
      {
        PrivateKeyDataInternal.Dispose();
      }

      RawPrivateKeyInternal = null;
      PrivateKeyDataInternal = null;

      EncryptionAlgorithmFactoryInternal = null;
      PublicKeyDataInternal = null;
      EncryptionStringInternal = string.Empty;
      PublicKeyAlgorithmStringInternal = string.Empty;
      CommentStringInternal = string.Empty;
      RawPublicKeyInternal = null;
      RawPrivateMacInternal = null;
    }



    [System.Diagnostics.CodeAnalysis.SuppressMessage( "Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors" )]
    public ISSHEncryptionAlgorithmFactory EncryptionAlgorithmFactory
    {
      get
      {
        return this.EncryptionAlgorithmFactoryInternal;
      }
      set
      {
        this.EncryptionAlgorithmFactoryInternal = value;
      }
    }

    public string PublicKeyAlgorithmString
    {
      get
      {
        return this.PublicKeyAlgorithmStringInternal;
      }
    }

    public string EncryptionString
    {
      get
      {
        return this.EncryptionStringInternal;
      }
    }

    public string CommentString
    {
      get
      {
        return this.CommentStringInternal;
      }
    }

    public SshPublicKeyPayload PublicKeyPayload
    {
      get
      {
        return this.PublicKeyDataInternal;
      }
    }

    public SshPrivateKeyPayload PrivateKeyPayload
    {
      get
      {
        return this.PrivateKeyDataInternal;
      }
    }
   
    public string PrivateMac
    {
      get
      {
        return this.RawPrivateMacInternal;
      }
    }
   
    /// <summary>
    /// Splits a line at its first colon and trims both parts: "Comment: rsa-key" gives header
    /// "Comment" and data "rsa-key", and "Comment:" gives empty data. Returns false with a null
    /// header for a null or empty line, a line without a colon, or one whose colon is its first
    /// character; Read's loop stops on that false.
    /// </summary>
    protected bool ParseLine( string line, out string header, out string data )
    {
      bool result = false;
      header = null;
      data = null;

      if( string.IsNullOrEmpty( line ) == true )
      {
        return false;
      }

      int index = line.IndexOf( HeaderTagDelimiterChar );
      if( index > 0 )
      {
        header = line.Substring( 0, index ).Trim();
        if( ( index = ( index + 1 ) ) < line.Length )
        {
          data = line.Substring( index ).Trim();
        }
        else
        {
          data = string.Empty;
        }
        result = true;
      }

      return result;
    }

    /// <summary>
    /// A null file does nothing, not even Reset, so data loaded earlier stays. The opened stream is
    /// disposed once Read returns or throws.
    /// </summary>
    public void Read( AbstractFile file )
    {
      if( file != null )
      {
        using( Stream stream = file.OpenRead() )
        {
          Read( stream );
        }
      }
    }

    public void Read( AbstractFile file, string passphrase )
    {
      if( file != null )
      {
        using( Stream stream = file.OpenRead() )
        {
          Read( stream, passphrase );
        }
      }
    }

    public void Read( AbstractFile file, byte[] passphrase )
    {
      if( file != null )
      {
        using( Stream stream = file.OpenRead() )
        {
          Read( stream, passphrase );
        }
      }
    }

    public void Read( Stream stream )
    {
      byte[] passphrase = null;
      Read( stream, passphrase );
    }

    /// <summary>
    /// A null or empty passphrase becomes null, the same as giving none. Encoding.ASCII turns any
    /// non-ASCII character into '?', so such passphrases will not match their intended bytes.
    /// </summary>
    public void Read( Stream stream, string passphrase )
    {
      byte[] passphraseBytes = null;
      if( string.IsNullOrEmpty( passphrase ) == false )
      {
        passphraseBytes = Encoding.ASCII.GetBytes( passphrase );
      }
      Read( stream, passphraseBytes );
    }

    public void Read( Stream stream, byte[] passphrase )
    {
      // Reset runs first, so a null stream leaves an empty object, and a read that throws keeps
      // only the fields parsed before the failure.
      Reset();

      if( stream == null )
      {
        return;
      }

      // The reader is never disposed, so the caller's stream is not closed here.
      StreamReader streamReader = new StreamReader( stream, Encoding.UTF8 );

      // Read the protocol identifier line
      String line = streamReader.ReadLine(); 

      bool result;
      String header;
      String data;

      result = ParseLine( line, out header, out data );
      // The first line must carry the key-type header, compared ignoring case, and its value (for
      // example ssh-rsa) becomes the algorithm string. A missing or unparsable first line gives a
      // null header, which compares unequal and also throws.
      if( StringComparer.OrdinalIgnoreCase.Compare( header, PuTTYPrivateKeyFile.KeyTypeHeaderString ) != 0 )
      {
        throw new SSHPublicKeyAuthenticationDataException( "PuTTY-User-Key-File-2 header missing. The data does not represent a PuTTY SSH-2 private key" );
      }

      this.PublicKeyAlgorithmStringInternal = data;

      int lineCount;
      StringBuilder buffer = new StringBuilder();


      // Read the rest of the body
      bool decryptionWasDone = false;

      // Reads header lines until ParseLine fails: at end of stream, on a blank line, or on any
      // line without a colon. Unknown headers are skipped. Because TryParse reassigns result in
      // the line-count branches, a count that fails to parse reads zero lines, decodes an empty
      // array and ends the loop.
      do
      {
        line = streamReader.ReadLine();
        result = ParseLine( line, out header, out data );
        if( StringComparer.OrdinalIgnoreCase.Compare( header, PuTTYPrivateKeyFile.EncryptionHeaderString ) == 0 )
        {
          this.EncryptionStringInternal = data;
        }
        else if( StringComparer.OrdinalIgnoreCase.Compare( header, PuTTYPrivateKeyFile.CommentHeaderString ) == 0 )
        {
          this.CommentStringInternal = data;
        }
        else if( StringComparer.OrdinalIgnoreCase.Compare( header, PuTTYPrivateKeyFile.PublicLinesHeaderString ) == 0 )
        {
          // The count says how many following lines hold the base64 block. They are joined without
          // separators and decoded, and FromBase64String throws FormatException on bad text. The
          // builder is emptied first because both blocks share it.
          result = int.TryParse( data, out lineCount );

          buffer.Length = 0;
          for( int i = 0; i < lineCount; i++ )
          {
            line = streamReader.ReadLine();
            buffer.Append( line );
          }

          this.RawPublicKeyInternal = Convert.FromBase64String( buffer.ToString() );
        }
        else if( StringComparer.OrdinalIgnoreCase.Compare( header, PuTTYPrivateKeyFile.PrivateLinesHeaderString ) == 0 )
        {
          result = int.TryParse( data, out lineCount );

          buffer.Length = 0;
          for( int i = 0; i < lineCount; i++ )
          {
            line = streamReader.ReadLine();
            buffer.Append( line );
          }

          this.RawPrivateKeyInternal = Convert.FromBase64String( buffer.ToString() );

          // Decryption runs as soon as the private block is decoded, using whatever Encryption
          // value was read before it, so an Encryption header after Private-Lines would come too
          // late. The result is true only when that value is not "none".
          decryptionWasDone = DecryptData( this.RawPrivateKeyInternal, this.EncryptionStringInternal, passphrase );
        }
        else if( StringComparer.OrdinalIgnoreCase.Compare( header, PuTTYPrivateKeyFile.PrivateMacHeaderString ) == 0 )
        {
          this.RawPrivateMacInternal = data;
        }
      }
      while( result == true );


      // When nothing was decrypted, the MAC key is built without a passphrase, so an unencrypted
      // file verifies whatever passphrase was supplied.
      if( decryptionWasDone == false )
      {
        passphrase = null;
      }

      // After real decryption, a mismatch is reported as a wrong password, since a wrong
      // passphrase changes both the decrypted bytes and the MAC key. Without decryption, a
      // mismatch means the file data itself does not agree with its MAC.
      if( VerifyPrivateMac( this.RawPrivateMacInternal, passphrase ) == false )
      {
        if( decryptionWasDone == true )
        {
          throw new SSHIncorrectPasswordException( "Computed MAC does not match the file's PrivateMAC data" );
        }
        else
        {
          throw new SSHPublicKeyAuthenticationDataException( "Computed MAC does not match the file's PrivateMAC data" );
        }
      }

      CreateKeyData();

    }

    /// <summary>
    /// Builds the cipher key by hashing a counter, written with SSHUInt32.Write, followed by the
    /// passphrase, and appending digests until the key size is filled. For example, a 256-bit key
    /// needs 32 bytes: counter 0 yields 20 bytes and counter 1 the remaining 12. The IV is all
    /// zeros. The name "none" still goes through the factory, which must return an algorithm for it
    /// or this method throws.
    /// </summary>
    [System.Diagnostics.CodeAnalysis.SuppressMessage( "Microsoft.Globalization", "CA1309:UseOrdinalStringComparison" )]
    protected bool DecryptData( byte[] data, string encryptionAlgorithmString, byte[] passphrase )
    {
      ISSHEncryptionAlgorithmFactory factory = this.EncryptionAlgorithmFactoryInternal;
      if( factory == null )
        factory = new DefaultSSHEncryptionAlgorithmFactory();

      bool decryption = ( StringComparer.OrdinalIgnoreCase.Compare( this.EncryptionStringInternal, "none" ) != 0 );
      ISSHEncryptionAlgorithm encryptionAlgorithm = factory.Create( this.EncryptionStringInternal );
      if( encryptionAlgorithm == null )
        throw new SSHPublicKeyAuthenticationDataException( "Could not create a encryption algorithm from identifier '{0}'", this.EncryptionStringInternal );

      SymmetricAlgorithm cryptoServiceProvider = encryptionAlgorithm.EncryptionAlgorithm;
      int keySize = ( cryptoServiceProvider.KeySize / 8 );

      byte[] keyBuffer = new byte[ keySize ];
      int keyByteIndex = 0;

      int numBytes;
      int bytesLeft = keySize;

      int sequence = 0;

      byte[] hash;
      HashAlgorithm sha1 = new SHA1CryptoServiceProvider();

      try
      {
        while( bytesLeft > 0 )
        {
          // Initialize starts each round fresh, so every digest covers only one counter and the
          // passphrase.
          sha1.Initialize();

          using( CryptoStream stream = new CryptoStream( Stream.Null, sha1, CryptoStreamMode.Write ) )
          {
            SSHUInt32.Write( sequence, stream );
            if( passphrase != null )
            {
              stream.Write( passphrase, 0, passphrase.Length );
            }
          }

          // Hash is read only after the using block has closed the CryptoStream, since closing it
          // completes the hash.
          hash = sha1.Hash;
          numBytes = Math.Min( bytesLeft, hash.Length );
          Buffer.BlockCopy( hash, 0, keyBuffer, keyByteIndex, numBytes );
          keyByteIndex += numBytes;
          bytesLeft -= numBytes;
          sequence++;
        }
      }
      finally
      {
        if( sha1 != null )
          sha1.Dispose();
      }


      //
      // Now decrypt our data
      //
      byte[] iv = new byte[ encryptionAlgorithm.IVSize / 8 ];

      // The decryptor writes its output over the input array; the final call is given no bytes and
      // its result is discarded.
      using( ICryptoTransform transform = cryptoServiceProvider.CreateDecryptor( keyBuffer, iv ) )
      {
        transform.TransformBlock( data, 0, data.Length, data, 0 );
        transform.TransformFinalBlock( data, 0, 0 );
      }

      return decryption;
    }

    /// <summary>
    /// The MAC key is the SHA-1 of MacKeyHeader followed by the passphrase. The keyed hash then
    /// covers the algorithm, encryption and comment strings and both raw blocks, each written as an
    /// SSH string, with the private block in its decrypted form. The private block must be
    /// decrypted before this runs.
    /// </summary>
    protected bool VerifyPrivateMac( string targetMac, byte[] passphrase )
    {
      // No MAC is present, so there is nothing to verify.
      if( ( targetMac == null ) || ( targetMac.Length == 0 ) )
      {
        return true;
      }

      // First, we have to compute the key used to perform the MAC.
      byte[] key;
      using( SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider() )
      {
        using( CryptoStream stream = new CryptoStream( Stream.Null, sha1, CryptoStreamMode.Write ) )
        {
          byte[] asciiKey = Encoding.ASCII.GetBytes( MacKeyHeader );
          stream.Write( asciiKey, 0, asciiKey.Length );
          if( passphrase != null )
          {
            stream.Write( passphrase, 0, passphrase.Length );
          }
        }

        key = sha1.Hash;
      }


      // Then compute the MAC itself
      byte[] mac;
      using( HMacSha1DataIntegrityAlgorithm dataIntegrityAlgorithm = new HMacSha1DataIntegrityAlgorithm() )
      {
        KeyedHashAlgorithm keyedHashAlgorithm = dataIntegrityAlgorithm.DataIntegrityAlgorithm;
        keyedHashAlgorithm.Key = key;

        using( CryptoStream stream = new CryptoStream( Stream.Null, keyedHashAlgorithm, CryptoStreamMode.Write ) )
        {
          SSHString.Write( this.PublicKeyAlgorithmStringInternal, Encoding.ASCII, stream );
          SSHString.Write( this.EncryptionStringInternal, Encoding.ASCII, stream );
          SSHString.Write( this.CommentStringInternal, Encoding.ASCII, stream );
          SSHString.Write( this.RawPublicKeyInternal, stream );
          SSHString.Write( this.RawPrivateKeyInternal, stream );
        }

        mac = keyedHashAlgorithm.Hash;
      }

      // Don't need this key anymore
      System.Array.Clear( key, 0, key.Length );

      // BitConverter gives "AB-12-…", so the dashes are removed; the later comparison ignores
      // case, so "ab12…" in the file also matches.
      string macString = BitConverter.ToString( mac );
      macString = macString.Replace( "-", string.Empty );

      return ( StringComparer.OrdinalIgnoreCase.Compare( macString, targetMac ) == 0 );
    }

    /// <summary>
    /// Only the exact lowercase names ssh-dss and ssh-rsa produce payloads; any other algorithm
    /// leaves both payload properties null without raising an error.
    /// </summary>
    protected void CreateKeyData()
    {
      if( StringComparer.Ordinal.Compare( this.PublicKeyAlgorithmStringInternal, "ssh-dss" ) == 0 )
      {
        this.PublicKeyDataInternal = new SshDssPublicKeyPayload();
        this.PublicKeyDataInternal.ReadPayload( this.RawPublicKeyInternal );

        this.PrivateKeyDataInternal = new SshDssPrivateKeyPayload();
        this.PrivateKeyDataInternal.ReadPayload( this.RawPrivateKeyInternal );
      }
      else if( StringComparer.Ordinal.Compare( this.PublicKeyAlgorithmStringInternal, "ssh-rsa" ) == 0 )
      {
        this.PublicKeyDataInternal = new SshRsaPublicKeyPayload();
        this.PublicKeyDataInternal.ReadPayload( this.RawPublicKeyInternal );

        this.PrivateKeyDataInternal = new SshRsaPrivateKeyPayload();
        this.PrivateKeyDataInternal.ReadPayload( this.RawPrivateKeyInternal );
      }
    }
  }
}
