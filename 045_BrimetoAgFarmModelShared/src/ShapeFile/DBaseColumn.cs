/*
 * Immutable description of one dBase column: its name, type, byte width, decimal count and the
 * byte offset of its value within a record.
 */
using System;

namespace Brimeto.Ag.FarmModel.Shared.ShapeFile
{
    public class DBaseColumn
    {
        private string _name;
        private DBaseType _type;
        private byte _length;
        private byte _decimals;
        /// <summary>
        /// The offset counts from the record start, where byte 0 is the deletion flag, so
        /// DBaseReader gives the first column offset 1.
        /// </summary>
        private int _offset;

        public DBaseColumn(string name, DBaseType type, byte length, byte decimals, int offset)
        {
            _name = name;
            _type = type;
            _length = length;
            _decimals = decimals;
            _offset = offset;
        }

        public string Name
        {
            get { return _name; }
        }

        public DBaseType Type
        {
            get { return _type; }
        }

        public int Offset
        {
            get { return _offset; }
        }

        public byte Length
        {
            get { return _length; }
        }

        public byte Decimal
        {
            get { return _decimals; }
        }
    }
}
