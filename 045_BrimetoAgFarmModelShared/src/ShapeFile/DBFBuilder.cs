/*
 * Writes a dBase III table file from a fixed column list. The constructor writes the file header
 * and all column descriptors at once. Each Write call then appends one fixed-width record and
 * rewrites the record count in the header, so the count matches the records written so far.
 * ToDBFString turns a value into text and ToASCII pads that text to the column's byte width.
 * Dispose closes the writer and releases the file.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace Brimeto.Ag.FarmModel.Shared.ShapeFile
{
    public class DBFBuilder : IDisposable
    {
        private static readonly Encoding Encoding = Encoding.UTF8;
        private readonly BinaryWriter _dbffile;
        private readonly List<DBaseColumn> _columns;
        private int _recCount;

        public DBFBuilder(string dbffile, List<DBaseColumn> columns)
        {
            _columns = columns;

            _dbffile = new BinaryWriter(new FileStream(dbffile, FileMode.Create), Encoding);

            // header (bytes 0 - 31)
            _dbffile.Write((byte)0x03); // 0 - dbf type
            var now = DateTime.Now;
            _dbffile.Write((byte)(now.Year - 1900)); // 1 - yy (since 1900) 
            _dbffile.Write((byte)now.Month); // 2 - mm
            _dbffile.Write((byte)now.Day); // 3 - dd
            _dbffile.Write((int)0); // 4..7 - number of records (updated on each write)
            // The record length starts at 1 for the deletion flag byte that begins each record.
            // For example, a 10-byte character column plus a logical column gives 1 + 10 + 1 = 12.
            short length = 1; // length of deleted flag
            foreach (var col in columns)
            {
                switch (col.Type)
                {
                    case DBaseType.Numeric:
                        length += col.Length;
                        break;
                    case DBaseType.Logical:
                        length += 1;
                        break;
                    case DBaseType.Character:
                        length += col.Length;
                        break;
                    case DBaseType.Date:
                        length += 8;
                        break;
                    default:
                        // Only Numeric, Logical, Character and Date columns can be written; any
                        // other type throws here, after the file has already been created.
                        throw new InvalidOperationException();
                }
            }
            // The header is 32 bytes of file header, plus 32 per column, plus the 0x0D terminator;
            // two columns give 32 + 64 + 1 = 97.
            _dbffile.Write((short)(columns.Count * 32 + 33)); // 8..9 - header length (offset to start of 1st record, including terminating 0x0D)
            _dbffile.Write(length); // 10..11 length of a record
            _dbffile.Write(new byte[20]); // 12..31 reserved

            // column definitions (32 bytes each)
            var strBuffer = new byte[11];
            var padding = new byte[14];
            foreach (var col in columns)
            {
                // strBuffer is reused for every column. Each name is encoded into it and written
                // before the next column overwrites it, and is zero-padded to 11 bytes.
                _dbffile.Write(ToASCII(col.Name, strBuffer, 0x00, false)); // 0..10 - name
                byte fieldType;
                byte fieldLength;
                byte fieldDecimal;

                switch (col.Type)
                {
                    case DBaseType.Numeric:
                        fieldType = 78; // N - ASCII numeric char
                        fieldLength = col.Length;
                        fieldDecimal = Convert.ToByte(col.Decimal);
                        break;
                    case DBaseType.Logical:
                        fieldType = 76; // L - boolean
                        fieldLength = 1;
                        fieldDecimal = 0;
                        break;
                    case DBaseType.Character:
                        fieldType = 67; // C - ASCII char
                        fieldLength = col.Length;
                        fieldDecimal = 0;
                        break;
                    case DBaseType.Date:
                        fieldType = 68; // D
                        fieldLength = 8;
                        fieldDecimal = 0;
                        break;
                    default:
                        throw new InvalidOperationException();
                }

                _dbffile.Write(fieldType); // 11 - type
                _dbffile.Write((int)0); // 12..15 - reserved/displacement of field in memory
                _dbffile.Write(fieldLength); // 16 - field length
                _dbffile.Write(fieldDecimal); // 17 - decimal count
                _dbffile.Write(padding); // 18..31 - reserved
            }
            _dbffile.Write((byte)0x0D); // end of header
        }

        /// <summary>
        /// Appends one record: a space marks it as not deleted, then each column's value follows in
        /// column order. A key missing from values, or a null value, leaves that field all spaces.
        /// The method always returns true.
        /// </summary>
        public bool Write(IDictionary<string, object> values)
        {
            _recCount++;
            _dbffile.Write((byte)0x20); // start of record
            foreach (var col in _columns)
            {
                object v;
                values.TryGetValue(col.Name, out v);
                string str;
                bool alignRight;
                str = ToDBFString(col, v, out alignRight);
                // Each field is written as col.Length bytes, padded with spaces.
                _dbffile.Write(ToASCII(str, col.Length, 0x20, alignRight));
            }
            // The running count is written back into header bytes 4..7 after every record. The
            // position then returns to the end so the next record is appended.
            _dbffile.Seek(4, SeekOrigin.Begin);
            _dbffile.Write(_recCount);
            _dbffile.Seek(0, SeekOrigin.End);
            return true;
        }

        /// <summary>
        /// Numbers are right-aligned and formatted with the column's decimal count, so 3.14159 with
        /// 2 decimals becomes "3.14". Booleans become T or F, and dates become yyyyMMdd. A null
        /// value gives an empty string, which the caller pads to spaces.
        /// </summary>
        private static string ToDBFString(DBaseColumn column, object value, out bool isRightAligned)
        {
            isRightAligned = false;

            if (value == null)
                return string.Empty;

            switch (column.Type)
            {
                case DBaseType.Character:
                    return Convert.ToString(value, CultureInfo.InvariantCulture);
                case DBaseType.Numeric:
                case DBaseType.Float:   // always double
                case DBaseType.Integer: // always integer
                case DBaseType.Double:  // always double
                    isRightAligned = true;
                    var d = Convert.ToDouble(value);
                    return d.ToString("F" + column.Decimal, CultureInfo.InvariantCulture);
                case DBaseType.Logical:
                    return (Convert.ToBoolean(value) ? "T" : "F");
                case DBaseType.Date:
                    return Convert.ToDateTime(value).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
                default:
                    throw new InvalidOperationException();
            }
        }

        private static byte[] ToASCII(string str, int size, byte padding, bool alignRight = false)
        {
            return ToASCII(str, new byte[size], padding, alignRight);
        }

        /// <summary>
        /// Encodes str as UTF-8 into buffer; text longer than the buffer is cut off by the encoder.
        /// The remaining bytes are filled with padding, placed after the text when left-aligned or
        /// before it when right-aligned.
        /// </summary>
        private static byte[] ToASCII(string str, byte[] buffer, byte padding, bool alignRight = false)
        {
            int charsUsed;
            int bytesUsed;
            bool completed;
            Encoding.GetEncoder().Convert(str.ToCharArray(), 0, str.Length, buffer, 0, buffer.Length, true, out charsUsed, out bytesUsed, out completed);

            var offset = buffer.Length - bytesUsed;
            // Right alignment moves the encoded bytes to the end of the buffer. For "3.14" in a
            // 6-byte field, bytesUsed is 4 and offset is 2, so the bytes move to positions 2..5
            // and positions 0..1 become padding. Array.Copy handles the overlapping ranges.
            if (alignRight && offset > 0)
                Array.Copy(buffer, 0, buffer, offset, bytesUsed);

            var start = alignRight ? 0 : bytesUsed;
            var end = alignRight ? offset : buffer.Length;
            for (var i = start; i < end; i++)
            {
                buffer[i] = padding;
            }

            return buffer;
        }

        public void Dispose()
        {
            // The record count is already in the header from the last Write, so closing is all
            // that remains.
            _dbffile.Close();
        }
    }
}
