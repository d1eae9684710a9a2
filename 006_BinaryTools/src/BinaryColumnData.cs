/*
 * Holds one cell's values for a BinaryRecordDataTable: the original value, its encoded and base
 * values, the decoded result and two flags. The constructor sets them all, and setters can change
 * them later. Difference, the string and double operators and the IConvertible conversions other
 * than ToType read only the decoded value, or its gap from the original. Code that formats or
 * converts a cell therefore always sees the decoded number.
 */
using System;


namespace BinaryTools
{
    /// <summary>
    /// Represents the data of a column in a BinaryRecordDataTable
    /// </summary>
    public class BinaryColumnData : IConvertible
    {
        #region Public Constructors

        // Constructor
        public BinaryColumnData(double original, double encoded, double baseValue, double decoded,
            bool redefinition, bool originalValueLogged)
        {
            // Each argument is stored as given and nothing is checked or derived here; Difference
            // is computed later from OriginalValue and DecodedValue.
            this.OriginalValue = original;
            this.EncodedValue = encoded;
            this.BaseValue = baseValue;
            this.DecodedValue = decoded;
            this.Redefinition = redefinition;
            this.OriginalValueLogged = originalValueLogged;
        }

        #endregion

        #region Public Properties

        // Absolute Difference between the Original and Decoded Values
        public double Difference
        {
            get
            {
                // Recomputed on every read, so it follows later changes to either value. For
                // example, original 10.5 with decoded 10.25 gives 0.25, and original 10.25 with
                // decoded 10.5 gives 0.25 as well.
                return Math.Abs((this.OriginalValue - this.DecodedValue));
            }
        }

        // Original value, before encoding
        public double OriginalValue
        {
            get { return this._originalValue; }
            set { _originalValue = value; }
        }

        public bool OriginalValueLogged
        {
            get { return this._originalValueLogged; }
            set { _originalValueLogged = value; }
        }

        public bool Redefinition
        {
            get { return this._redefinition; }
            set { _redefinition = value; }
        }

        // Encoded value
        public double EncodedValue
        {
            get { return this._encodedValue; }
            set { _encodedValue = value; }
        }

        public double BaseValue
        {
            get { return this._baseValue; }
            set { _baseValue = value; }
        }

        // Decoded final value
        public double DecodedValue
        {
            get { return this._decodedValue; }
            set { _decodedValue = value; }
        }

        #endregion

        #region Public operator methods

        /// <summary>
        /// Implicit, so a cell can be passed wherever a string is expected. The decoded value is
        /// formatted with the current culture, and a null operand throws NullReferenceException.
        /// </summary>
        public static implicit operator string(BinaryColumnData operand)
        {
            return operand.DecodedValue.ToString();
        }

        /// <summary>
        /// The explicit cast yields the decoded value with no rounding; the encoded and original
        /// values must be read through their own properties.
        /// </summary>
        public static explicit operator double(BinaryColumnData operand)
        {
            return operand.DecodedValue;
        }

        #endregion

        #region IConvertible Members

        /// <summary>
        /// The integer conversions pass the boxed decoded double to Convert. It is rounded to the
        /// nearest whole number with ties to even (2.5 gives 2, 3.5 gives 4), and a value outside
        /// the target range throws OverflowException.
        /// </summary>
        public ulong ToUInt64(IFormatProvider provider)
        {
            return Convert.ToUInt64(this._decodedValue, provider);
        }

        public sbyte ToSByte(IFormatProvider provider)
        {
            return Convert.ToSByte(this._decodedValue, provider);
        }

        public double ToDouble(IFormatProvider provider)
        {
            return Convert.ToDouble(this._decodedValue, provider);
        }

        public DateTime ToDateTime(IFormatProvider provider)
        {
            // Convert has no double-to-DateTime conversion, so this throws InvalidCastException
            // whatever the decoded value is.
            return Convert.ToDateTime(this._decodedValue, provider);
        }

        public float ToSingle(IFormatProvider provider)
        {
            return Convert.ToSingle(this._decodedValue, provider);
        }

        public bool ToBoolean(IFormatProvider provider)
        {
            // Zero gives false; any other value, NaN included, gives true.
            return Convert.ToBoolean(this._decodedValue, provider);
        }

        public int ToInt32(IFormatProvider provider)
        {
            return Convert.ToInt32(this._decodedValue, provider);
        }

        public ushort ToUInt16(IFormatProvider provider)
        {
            return Convert.ToUInt16(this._decodedValue, provider);
        }

        public short ToInt16(IFormatProvider provider)
        {
            return Convert.ToInt16(this._decodedValue, provider);
        }

        public string ToString(IFormatProvider provider)
        {
            // Uses the given provider, unlike the implicit string operator, so the decimal
            // separator follows the provider rather than the current culture.
            return Convert.ToString(this._decodedValue, provider);
        }

        public byte ToByte(IFormatProvider provider)
        {
            return Convert.ToByte(this._decodedValue, provider);
        }

        public char ToChar(IFormatProvider provider)
        {
            // Double has no char conversion, so this throws InvalidCastException for every decoded
            // value.
            return Convert.ToChar(this._decodedValue, provider);
        }

        public long ToInt64(IFormatProvider provider)
        {
            return Convert.ToInt64(this._decodedValue, provider);
        }

        public TypeCode GetTypeCode()
        {
            // The field is declared double, so this returns TypeCode.Double whatever the value is.
            return Type.GetTypeCode(this._decodedValue.GetType());
        }

        public decimal ToDecimal(IFormatProvider provider)
        {
            return Convert.ToDecimal(this._decodedValue, provider);
        }

        /// <summary>
        /// Convert.ChangeType calls the specific To methods above for built-in target types and
        /// reaches this method only for other types, which then throw.
        /// </summary>
        public object ToType(Type conversionType, IFormatProvider provider)
        {
            // Nothing else is supported.
            throw new System.NotSupportedException();
        }

        public uint ToUInt32(IFormatProvider provider)
        {
            return Convert.ToUInt32(this._decodedValue, provider);
        }

        #endregion

        #region Private fields

        // The original value, before encoding
        private double _originalValue;

        // The value encoded
        private double _encodedValue;

        // The final value after decoding
        private double _decodedValue;

        private double _baseValue;

        private bool _redefinition;

        private bool _originalValueLogged = true;

        #endregion
    }
}
