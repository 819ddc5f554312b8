/*
 * A list of single-line strings: Add splits multi-line input into separate entries, the hiding
 * members refuse values that contain CR or LF, and ToString ends every entry with CRLF. Fixed-size
 * and read-only flags are stored and reported, and Clear honors the fixed-size flag by blanking
 * entries instead of removing them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Xceed.SSH.Client
{
  internal class StringList : List<string>
  {
    /// <summary>
    /// m_fixedSize is read only by Clear, and m_readOnly is only reported through IsReadOnly.
    /// </summary>
    private bool m_fixedSize;
    private bool m_readOnly;

    public StringList()
    {
    }

    public StringList( bool fixedSize, bool readOnly )
    {
      m_fixedSize = fixedSize;
      m_readOnly = readOnly;
    }

    /// <summary>
    /// this.Add here is the line-splitting Add, so a value with line breaks becomes several
    /// entries; a null value makes StringReader throw ArgumentNullException.
    /// </summary>
    public StringList( string value, bool fixedSize, bool readOnly )
    {
      this.Add( value );
      m_fixedSize = fixedSize;
      m_readOnly = readOnly;
    }

    /// <summary>
    /// Single-value and array lists are fixed-size and read-only unless the flags are passed.
    /// </summary>
    public StringList( string value )
      : this( value, true, true )
    {
    }

    /// <summary>
    /// AddRange is List's own, so these values are added without splitting or checking, line breaks
    /// included.
    /// </summary>
    public StringList( string[] values, bool fixedSize, bool readOnly )
    {
      this.AddRange( values );

      m_fixedSize = fixedSize;
      m_readOnly = readOnly;
    }

    public StringList( string[] values )
      : this( values, true, true )
    {
    }

    /// <summary>
    /// Copies the entries but not the flags, so the copy starts out neither fixed-size nor
    /// read-only.
    /// </summary>
    public StringList( StringList template )
      : base( template )
    {
    }

    public bool IsFixedSize
    {
      get
      {
        return m_fixedSize;
      }
    }

    public bool IsReadOnly
    {
      get
      {
        return m_readOnly;
      }
    }

    /// <summary>
    /// Like the other members hidden with new, this check runs only when called through a
    /// StringList reference; a call through List&lt;string&gt; reaches the base member directly.
    /// </summary>
    public new bool Contains( string value )
    {
      if( ( value != null ) && ( value.IndexOfAny( new char[] { '\r', '\n' } ) != -1 ) )
      {
        throw new ArgumentException( "The value cannot contain a line feed or carriage return." );
      }

      return base.Contains( value );
    }

    public new int IndexOf( string value )
    {
      if( ( value != null ) && ( value.IndexOfAny( new char[] { '\r', '\n' } ) != -1 ) )
      {
        throw new ArgumentException( "The value cannot contain a line feed or carriage return." );
      }

      return base.IndexOf( value );
    }

    public new string this[ int index ]
    {
      get
      {
        return base[ index ];
      }

      set
      {
        if( ( value != null ) && ( value.IndexOfAny( new char[] { '\r', '\n' } ) != -1 ) )
        {
          throw new ArgumentException( "The value cannot contain a line feed or carriage return." );
        }

        base[ index ] = value;
      }
    }

    public new void Insert( int index, string value )
    {
      if( ( value != null ) && ( value.IndexOfAny( new char[] { '\r', '\n' } ) != -1 ) )
      {
        throw new ArgumentException( "The value cannot contain a line feed or carriage return." );
      }

      base.Insert( index, value );
    }

    public new void Remove( string value )
    {
      if( ( value != null ) && ( value.IndexOfAny( new char[] { '\r', '\n' } ) != -1 ) )
      {
        throw new ArgumentException( "The value cannot contain a line feed or carriage return." );
      }

      base.Remove( value );
    }

    /// <summary>
    /// With a fixed size, every entry becomes an empty string and Count is unchanged, so three
    /// entries clear to three empty strings.
    /// </summary>
    public new void Clear()
    {
      if( this.IsFixedSize == true )
      {
        for( int i = 0; i < this.Count; i++ )
        {
          this[ i ] = string.Empty;
        }
      }
      else
      {
        base.Clear();
      }
    }

    /// <summary>
    /// Adds the value as a single entry with no splitting or checking, and returns its index.
    /// </summary>
    public int AddOne( string value )
    {
      base.Add( value );
      return ( this.Count - 1 );
    }

    /// <summary>
    /// StringReader.ReadLine splits on CR, LF or CRLF, and the method returns the index of the
    /// first line added. For example, "a\r\nb" adds "a" and "b" and returns the index of "a", while
    /// an empty string adds nothing and returns -1.
    /// </summary>
    public new int Add( string value )
    {
      int index = -1;
      using( StringReader reader = new StringReader( value ) )
      {
        string line = null;
        while( ( line = reader.ReadLine() ) != null )
        {
          int addIndex = this.AddOne( line );
          if( index == -1 )
          {
            index = addIndex;
          }
        }
      }

      return index;
    }

    /// <summary>
    /// The capacity is the sum of each entry's length plus 2 for its CRLF. Every entry, the last
    /// included, ends with CRLF, and an empty list gives an empty string.
    /// </summary>
    public override string ToString()
    {
      int capacity = 0;
      for( int i = 0; i < this.Count; i++ )
      {
        capacity += ( this[ i ].Length + 2 );
      }

      StringBuilder stringBuilder = new StringBuilder( capacity );

      for( int i = 0; i < this.Count; i++ )
      {
        stringBuilder.Append( this[ i ] );
        stringBuilder.Append( '\r' );
        stringBuilder.Append( '\n' );
      }

      return stringBuilder.ToString();
    }

    /// <summary>
    /// Sets both flags, and no member here clears them again.
    /// </summary>
    internal void Freeze()
    {
      m_fixedSize = true;
      m_readOnly = true;

      return;
    }

  }
}
