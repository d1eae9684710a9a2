/*
 * Reads dBase tables one record at a time. The constructor parses the header and column
 * descriptors, computes each column's offset, and leaves the stream at the first record. Read or
 * Read(index) then loads one record into a shared buffer. GetValue, GetValues and the indexers
 * decode fields from whichever record was loaded last, so values taken before a successful Read
 * come from an empty buffer or an earlier record. Close and Dispose close the stream only when the
 * reader owns it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace Brimeto.Ag.FarmModel.Shared.ShapeFile
{
    public class DBaseReader : IDisposable
    {
        private bool _ownsStream;
        private Stream _stream;
        private uint _numberOfRecords;
        private ushort _startOfRecords;
        private byte[] _record;

        private List<DBaseColumn> _columns;

        /// <summary>
        /// A reader built from a path opens the file read-only, lets other processes keep reading
        /// and writing it, and owns the stream.
        /// </summary>
        public DBaseReader(string path) : this(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        {}

        public DBaseReader(Stream stream, bool ownsStream = true)
        {
            _stream = stream;
            _ownsStream = ownsStream;

            try
            {
                // If the header cannot be parsed, the stream is released before the exception
                // propagates, since the caller never gets an object to dispose.
                ReadHeader();
            }
            catch
            {
                Close();
                throw;    
            }
        }

        public void Close()
        {
            if(_ownsStream && _stream != null)
                _stream.Close();

            _stream = null;
        }

        public bool IsClosed { get { return _stream == null; } }

        public bool Read()
        {
            // Returns false when fewer bytes than one record arrive, which happens at the end of
            // the data.
            return _stream.Read(_record, 0, _record.Length) == _record.Length;
        }

        public bool Read(int recordIndex)
        {
            // Record i starts at the header length plus i times the record length; with a header
            // of 97 and 12-byte records, record 3 starts at byte 133.
            _stream.Seek(_startOfRecords + recordIndex * _record.Length, SeekOrigin.Begin);
            return Read();
        }

        void IDisposable.Dispose()
        {
            Close();
        }

        public int FieldsCount
        {
            get { return _columns.Count; }
        }

        public uint RecordCount
        {
            get { return _numberOfRecords; }
        }

        public string GetName(int i)
        {
            // Names come back lowercased, while GetOrdinal matches the stored name exactly. A name
            // from GetName therefore finds its column only if the stored name was already
            // lowercase.
            return _columns[i].Name.ToLower();
        }

        public int GetOrdinal(string name)
        {
            // Returns -1 when no column matches, and the name indexer then fails on _columns[-1].
            return _columns.FindIndex(o => o.Name == name);
        }

        public Type GetFieldType(int i)
        {
            switch (_columns[i].Type)
            {
                case DBaseType.Character:
                    return typeof(String);
                case DBaseType.Logical:
                    return typeof(Boolean);
                case DBaseType.Date:
                    return typeof(DateTime);
                case DBaseType.Numeric: // integer or double
                case DBaseType.Float:   // always double
                case DBaseType.Integer: // always integer
                case DBaseType.Double:  // always double
                    return typeof(Double);
                default:
                    throw new InvalidOperationException();
            }
        }

        /// <summary>
        /// Character fields give strings, Logical gives a bool or null, and Date a DateTime or
        /// null. Numeric and Float give parsed text as a double or null, and Integer and Double
        /// give binary values as a double.
        /// </summary>
        public object GetValue(int i)
        {
            var column = _columns[i];
            var type = column.Type;
            var offset = column.Offset;
            var length = column.Length;

            switch (type)
            {
                case DBaseType.Character:
                    return GetRawString(offset, length);
                case DBaseType.Logical:
                    return GetRawBool(offset);
                case DBaseType.Date:
                    return GetRawDate(offset, length);
                case DBaseType.Integer:
                    return GetRawInteger(offset);
                case DBaseType.Double:
                    return GetRawDouble(offset);
                case DBaseType.Numeric:
                case DBaseType.Float:
                    return GetRawNumeric(offset, length);

                default:
                    throw new NotSupportedException();
            }
        }

        public Dictionary<string, object> GetValues()
        {
            // Keys ignore case, and when two columns share a name, the first column's value is
            // kept.
            var result = new Dictionary<string, object>(StringComparer.InvariantCultureIgnoreCase);

            for (int i = 0; i < _columns.Count; i++)
            {
                if (!result.ContainsKey(_columns[i].Name))
                    result.Add(_columns[i].Name, GetValue(i));
            }

            return result;
        }

        public object this[string name]
        {
            get { return GetValue(GetOrdinal(name)); }
        }

        public object this[int i]
        {
            get { return GetValue(i); }
        }

        private static DBaseType AsciiToType(byte asciiValue)
        {
            // Type letters are matched case-insensitively; an unknown letter makes the constructor
            // fail.
            switch (Char.ToUpper((char)asciiValue))
            {
                case 'C':
                    return DBaseType.Character;
                case 'D':
                    return DBaseType.Date;
                case 'F':
                    return DBaseType.Float;
                case 'I':
                    return DBaseType.Integer;
                case 'L':
                    return DBaseType.Logical;
                case 'N':
                    return DBaseType.Numeric;
                case 'O':
                    return DBaseType.Double;
                default:
                    throw new InvalidOperationException();
            }
        }

        private void ReadHeader()
        {
            var headerBuffer = new byte[32];
            if (_stream.Read(headerBuffer, 0, headerBuffer.Length) != headerBuffer.Length)
                throw new EndOfStreamException();

            if (headerBuffer[0] != 0x03 && headerBuffer[0] != 0x83)
                throw new InvalidOperationException(); // not supported

            _numberOfRecords = BitConverter.ToUInt32(headerBuffer, 4);
            _startOfRecords = BitConverter.ToUInt16(headerBuffer, 8);

            // The descriptor bytes are the header length minus the 32-byte file header and the
            // one-byte 0x0D terminator. A header length of 97 gives 64 bytes, which is two 32-byte
            // descriptors.
            var columnsBuffer = new byte[_startOfRecords - 33];
            if (_stream.Read(columnsBuffer, 0, columnsBuffer.Length) != columnsBuffer.Length)
                throw new EndOfStreamException();
            _columns = new List<DBaseColumn>();
            // Offsets start at 1 because byte 0 of every record is the deletion flag; each
            // column's offset is the sum of the widths before it.
            var offset = 1;
            for (var i = 0; i < columnsBuffer.Length; i += 32)
            {
                var fieldName = Encoding.UTF8.GetString(columnsBuffer, i, 11);
                var fieldType = AsciiToType(columnsBuffer[i+11]);
                var fieldLength = columnsBuffer[i+16];
                var fieldDecimals = columnsBuffer[i+17];

                // Names are zero-padded to 11 bytes, so a name ends at its first zero byte.
                var endOfName = fieldName.IndexOf('\0');
                if (endOfName >= 0)
                    fieldName = fieldName.Substring(0, endOfName);

                _columns.Add(new DBaseColumn(fieldName, fieldType, fieldLength, fieldDecimals, offset));
                offset += fieldLength;
            }

            // The final offset is the full record length, deletion flag included. The seek skips
            // the terminator so that Read starts at record 0.
            _record = new byte[offset];
            _stream.Seek(_startOfRecords, SeekOrigin.Begin);
        }

        private bool? GetRawBool(int offset)
        {
            // A space means no value. T, Y and 1 mean true and F, N and 0 mean false, in either
            // case; any other byte throws.
            var c = Char.ToUpper((char)_record[offset]);

            if (c == ' ') return null;

            if (c == 'T' || c == 'Y' || c == '1')
                return true;

            if (c == 'F' || c == 'N' || c == '0')
                return false;

            throw new InvalidOperationException();
        }

        private DateTime? GetRawDate(int offset, int length)
        {
            var str = GetRawString(offset, length);
            if (string.IsNullOrEmpty(str))
                return null;

            var result = DateTime.MinValue;
            // Blank or unparseable dates give null rather than an exception.
            if (!DateTime.TryParseExact(str, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out result))
                return null;

            return result;
        }

        public double GetRawDouble(int offset)
        {
            // Binary fields are read with BitConverter in the machine's byte order.
            return BitConverter.ToDouble(_record, offset);
        }

        public double GetRawInteger(int offset)
        {
            return BitConverter.ToInt32(_record, offset);
        }

        public double? GetRawNumeric(int offset, int length)
        {
            var str = GetRawString(offset, length);
            if (string.IsNullOrEmpty(str))
                return null;

            double result;
            // Leading spaces and a sign are allowed, and trailing spaces were already trimmed, so
            // "   -3.5" parses to -3.5. Text that fails to parse gives null.
            if (!Double.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out result))
                return null;

            return result;
        }

        private string GetRawString(int offset, int length)
        {
            // A zero byte inside the field ends the text early; without one, the whole width is
            // decoded and trailing spaces are trimmed.
            var eos = Array.FindIndex(_record, offset, length, v => v == 0);
            if (eos >= 0)
                length = eos - offset;

            return Encoding.UTF8.GetString(_record, offset, length).TrimEnd(' ');
        }
    }
}
