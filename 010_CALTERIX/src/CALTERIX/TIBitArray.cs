/*
 * Wraps a BitArray so that a fixed-size set of bits can be read and written as an unsigned
 * integer, counted, compared, cloned and shown as binary, hex or a list of set bit numbers. Bit 0
 * is the least significant bit in every integer conversion and is printed rightmost in binary
 * form. Display labels and colours come first from the optional BitFormatter held in Formatter.
 * When there is no formatter, or it returns null, the protected virtual _Label and _Color_*
 * defaults answer instead, so a subclass can customise either layer. The size is set by Init in
 * the constructors and changes afterwards only when Shift drops a bit.
 */
using System;
using System.Linq;
using System.Text;
using System.Collections;

using System.Drawing;

namespace CALTERIX
{
    [Serializable]
    public class TIBitArray : ICloneable, ITIBitArray
    {
        #region protected fields
        /// <summary>
        /// Backing storage, created by Init or assigned directly by Clone; the protected
        /// parameterless constructor leaves it unset.
        /// </summary>
        protected BitArray _Bits;
        protected BitFormatter _Formatter = null;
        #endregion

        #region public members
        public BitArray Bits { get { return _Bits; } }

        /// <summary>
        /// Both accessors run Validate_Index first, so an index at or past Length raises an
        /// exception whose message names the bit count.
        /// </summary>
        public bool this[ int i ]
        {
            get { Validate_Index( i );  return Bits[i]; }
            set { Validate_Index( i );  Bits[i] = value; }
        }

        /// <summary>
        /// Both counts call Match, which walks every bit, so each read takes time proportional to
        /// Length.
        /// </summary>
        public int Num_On { get { return Match( true );  } }
        public int Num_Off { get { return Match( false );  } }

        /// <summary>
        /// Largest value the bit count can hold, 2^Length - 1, computed through a double; for
        /// example, Length 8 gives 256 - 1 = 255.
        /// </summary>
        public ulong Max { get { return (ulong)Math.Pow(2, Length) - 1; } }

        /// <summary>
        /// Every hook in this base formatter returns null or does nothing, which means "no
        /// opinion", so the TIBitArray methods fall back to their own defaults; use_id and label_id
        /// are passed through unchanged so that an override can offer several variants per bit.
        /// </summary>
        [Serializable]
        public class BitFormatter
        {
            public virtual System.Drawing.Color? Color_Foreground( TIBitArray bits, int i, int use_id )    { return null; }
            public virtual System.Drawing.Color? Color_Background( TIBitArray bits, int i, int use_id )    { return null; }
            public virtual string                Label           ( TIBitArray bits, int i, int label_id ) { return null; }
            public virtual void                  Label           ( TIBitArray bits, int i, int label_id, string label_string ) {}
        }

        public enum StringFormat { Binary, Hex, BinaryVerbose, Indexes, Positions };

        /// <summary>
        /// Bit i adds 2^i, so bits 0 and 2 set give 1 + 4 = 5; the setter writes only the first
        /// Length bits of value, so setting 0x1F on a 3-bit array stores 7.
        /// </summary>
        public ulong               UInt64              
        { 
            get         
            {
                ulong value = 0;
                
                for ( int i = 0; i < Bits.Length; i++ )
                    if ( Bits[i] )
                        value += 1UL << i;

                return value;
            }
            set 
            {
                for ( int i = 0; i < Bits.Length; i++ )
                    Bits[i] = ( value & ( 1UL << i ) ) != 0;

            }
        } 

        /// <summary>
        /// Same weighting as UInt64, but the shifts are built as int values.
        /// </summary>
        public uint                UInt32
        {
            get
            {
                uint value = 0;

                for (int i = 0; i < Bits.Length; i++)
                    if (Bits[i])
                        value += (uint)(1 << i);

                return value;
            }
            set
            {
                for (int i = 0; i < Bits.Length; i++)
                    Bits[i] = ( ((int)value) & (1 << i)) != 0;

            }
        }

        /// <summary>
        /// Sixteen-bit counterpart; in the setter, a bit is set when the masked value is nonzero.
        /// </summary>
        public ushort              UInt16
        {
            get
            {
                ushort value = 0;

                for (int i = 0; i < Bits.Length; i++)
                    if (Bits[i])
                        value += (ushort)(1 << i);

                return value;
            }
            set
            {
                for (int i = 0; i < Bits.Length; i++)
                    Bits[i] = ( ( value & (ushort)(1 << i) ) > 0 );

            }
        }

        /// <summary>
        /// Goes through UInt64, so the getter keeps only the low 8 bits of the full value, and the
        /// setter clears every bit above bit 7.
        /// </summary>
        public byte                Byte
        {
            get 
            {
                return (byte)UInt64;
            }
            set { UInt64 = value; }
        }

        public int                 Length              
        { 
            get 
            { 
                return Bits.Length; 
            } 
        }
        
        //
        // the formatter, which the user should override to provide information
        // about what the bits mean
        // 

        public virtual BitFormatter Formatter
        {
            get { return _Formatter;  }
            set { _Formatter = value; }
        }

        /// <summary>
        /// Removes the bit at index by moving each higher bit down one place; with bits 3..0 = 1011
        /// and index 1, the result is 0101 if maintain_size is true (top bit cleared, Length
        /// unchanged) or 101 if it is false (array shrinks by one).
        /// </summary>
        public void Shift( int index, bool maintain_size )
        {
            for ( int i = index; i < (Length -1); i++ )
                Bits[i] = Bits[i+1];

            if ( maintain_size )
                Bits[ Length - 1] = false;
            else
                Bits.Length--;

        }

        #endregion

        #region constructors
        /// <summary>
        /// Init runs before any value is written because the integer setters loop over Bits.Length.
        /// </summary>
        public TIBitArray( int size, ulong value ) { Init( size );  UInt64 = value; }
        public TIBitArray( int size, byte value  ) { Init( size );  Byte   = value; }
        public TIBitArray( int size              ) { Init( size ); }
        /// <summary>
        /// Leaves both fields unset; Clone uses it and then fills _Bits and _Formatter itself.
        /// </summary>
        protected TIBitArray(                    ) { }
        #endregion

        #region public functions
        public string Label( int i )                            { return Label( i, 0 ); }
        /// <summary>
        /// A non-null formatter label wins; otherwise _Label supplies the default text "Bit i".
        /// </summary>
        public string Label( int i, int label_id )              
        { 
            if ( Formatter != null )
            {
                string label = Formatter.Label( this, i, label_id );
                if ( label != null )
                    return label;
            }
            return _Label( i, label_id ); 
        }

        /// <summary>
        /// Storing a label is handed to the formatter only, so without a formatter the call has no
        /// effect.
        /// </summary>
        public void   Label( int bit_index, int label_id, string label_string )
        {
            if ( Formatter != null )
                Formatter.Label( this, bit_index, label_id, label_string );
        }

        /// <summary>
        /// In this base class both Supported and Reserved return true for every bit, whatever the
        /// arguments.
        /// </summary>
        public virtual bool Supported( int i, bool is_smbalertmask_register=false )   {
            return true;
        }
        public virtual bool Reserved ( int i )                  { return true; }

        /// <summary>
        /// Uses the same fallback as Label: a formatter colour is used when it has a value, and
        /// otherwise the default is red for a set bit and green for a clear one.
        /// </summary>
        public Color Color_Background( int i, int use_id )      
        { 
            if ( Formatter != null )
            {
                Color? color = Formatter.Color_Background( this, i, use_id );
                if ( color.HasValue )
                    return color.Value;
            }
            return _Color_Background( i, use_id ); 
        }

        public Color Color_Foreground( int i, int use_id )
        {
            if ( Formatter != null )
            {
                Color? color = Formatter.Color_Foreground( this, i, use_id );
                if ( color.HasValue )
                    return color.Value;
            }
            return _Color_Foreground( i, use_id );
        }

        public override string ToString() 
        { 
            return ToString( StringFormat.Binary, "", "" ); 
        }
        
        /// <summary>
        /// Positions gets a "#" prefix and counts from 1, so bits 0 and 3 set give "#1,4", while
        /// Indexes gives "0,3".
        /// </summary>
        public string ToString( StringFormat format )           
        { 
            if ( format == StringFormat.Positions )
                return ToString( format, "<empty>", "#" );
            else
                return ToString( format, "<empty>", "" );
        }

        /// <summary>
        /// Binary prints the highest bit first, so 5 in 4 bits gives "0101", and BinaryVerbose adds
        /// the count, giving "4 bits: 0101". Hex goes through UInt64 and drops leading zeros,
        /// giving "0x5". A null Bits yields "&lt;null&gt;" before any format is examined.
        /// </summary>
        public string ToString( StringFormat format,
                                string no_bits_set_text,
                                string prefix_if_bits_set
            )
        {
            if ( Bits == null )
                return "<null>";
                
            switch ( format )
            {
                default:
                    throw new TIException( "unexpected StringFormat {}", format );
                case StringFormat.Binary:

                    StringBuilder sb = new StringBuilder();
                    for ( int i = Bits.Length - 1; i >= 0; i-- )
                        sb.Append( Bits[i] ? "1" : "0" );
                    return sb.ToString();

                case StringFormat.BinaryVerbose:

                    return Bits.Length.ToString( ) + " bits: " + ToString();

                case StringFormat.Hex:

                    return "0x" + UInt64.ToString( "X" );

                case StringFormat.Indexes:
                case StringFormat.Positions:

                    if ( Num_On == 0 )
                        return no_bits_set_text;

                    TIStringBuilder text = new TIStringBuilder();

                    for ( int i = 0; i < Length; i++ )
                        if ( this[i] )
                        {
                            // The prefix is written once, before the first number, and every later
                            // number is preceded by a comma.
                            if ( text.Length > 0 )
                                text.Append( "," );
                            else
                                text.Append( prefix_if_bits_set );
                            
                            if ( format == StringFormat.Indexes )
                                text.Append( i );
                            else
                                text.Append( i+1 );
                        }
                    return text.ToString();
            }
          
        }

        /// <summary>
        /// Equality requires the other object to be a TIBitArray with the same Length and the same
        /// value at each index; the formatter is not compared.
        /// </summary>
        public override bool Equals( object obj )
        {
            TIBitArray b2 = obj as TIBitArray;
            if ( b2 == null )
                return false;

            if ( Length != b2.Length )
                return false;

            for ( int i = 0; i < Length; i++ )
                if ( this[i] != b2[i] )
                    return false;

            return true;
        }
        
        /// <summary>
        /// Indexes returns 0..Length-1, and Indexes_That_Are_Set filters that list through the
        /// indexer, so the result is in ascending order.
        /// </summary>
        public int    Match( bool value ) { int matches = 0; for ( int i = 0; i < Length; i++ ) if ( this[i] == value ) matches++; return matches; }
        public int[]  Indexes(          ) { int[] a = new int[ Length ]; for ( int i = 0; i < Length; i++ ) a[i] = i;  return a; }
        public TIList< int > Indexes_That_Are_Set() { TIList< int > list = new TIList< int >();  foreach ( int i in Indexes() ) { if ( this[i] ) list.Add( i ); }  return list; }  

        object ICloneable.Clone() { return Clone(); }
        /// <summary>
        /// Copies the bits into a new BitArray but shares the same formatter instance, and the new
        /// object is always a base TIBitArray unless a subclass overrides this method.
        /// </summary>
        public virtual TIBitArray Clone() { return new TIBitArray() { _Bits = (BitArray)Bits.Clone(), _Formatter = this._Formatter }; }
        public void Set_All( bool value )  { Bits.SetAll( value );  }
        #endregion
        #region protected members
        protected virtual string     _Label( int i, int label_id )          { return "Bit " + i.ToString(); }
        protected virtual Color      _Color_Background( int i, int use_id ) { return this[i] ? Color.Red : Color.Green; }
        protected virtual Color      _Color_Foreground( int i, int use_id ) { return Color.Black; }
        #endregion

        #region private methods
        /// <summary>
        /// Every bit of a new BitArray starts as false, so an array built with only a size reads as
        /// 0.
        /// </summary>
        protected void Init( int size      ) { _Bits = new BitArray( size ); }

        private void Validate_Index( int i ) 
        {
            if ( i >= Length )
                throw new Exception( StringUtils.Format( "you tried to access bit {}, but there are only {} bits in this bit array", i, Length ) );
        }
        #endregion
    }
}
