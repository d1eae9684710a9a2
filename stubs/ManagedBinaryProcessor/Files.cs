// Stands in for the native EvenByteDelta reader and writer behind ManagedBinaryProcessor. The native format is not
// in the repository, so this stand-in keeps its own layout (little-endian, strings as length-prefixed UTF-8):
// a file is a run of data blocks, one per writer session (Open .. Close), each appended at the end:
//   "EBD1" | int32 row count | int32 row bytes | bool logging | bool redefinition (an earlier block exists)
//   | string header (the writer's connection info) | int16 column count
//   | per column: byte type (0 delta, 1 choice), string id, bool infrequently changes,
//     then double precision, double max delta (delta) or int16 count + strings (choice)
//   | rows: per column a byte (0 null, 1 value) and a double (delta) or a string (choice).
// Delta columns keep the value written; on reading, base = previous value of the column, encoded = the step to
// it in units of the precision (rounded), value = base + encoded * precision (the value itself when precision is 0).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace ManagedBinaryProcessor
{
    internal class Block
    {
        internal const string Signature = "EBD1";
        internal int RowCount, RowBytes;
        internal bool Logging, Redefinition;
        internal string Header;
        internal List<ColumnDefinition> Columns = new List<ColumnDefinition>();

        internal void Write(System.IO.BinaryWriter w)
        {
            w.Write(Encoding.ASCII.GetBytes(Signature));
            w.Write(RowCount);
            w.Write(RowBytes);
            w.Write(Logging);
            w.Write(Redefinition);
            w.Write(Header ?? "");
            w.Write((short)Columns.Count);
            foreach (ColumnDefinition column in Columns)
            {
                w.Write((byte)column.GetColumnType());
                w.Write(column.ID ?? "");
                w.Write(column.GetInfrequentlyChangesFlag());
                if (column is DeltaDefinition delta)
                {
                    w.Write(delta.GetPrecision());
                    w.Write(delta.GetMaxDelta());
                }
                else
                {
                    ChoiceDefinition choice = (ChoiceDefinition)column;
                    w.Write(choice.GetChoiceCount());
                    foreach (string item in choice.Choices)
                        w.Write(item ?? "");
                }
            }
        }

        // Null when the bytes at the reader's position are not a block.
        internal static Block Read(System.IO.BinaryReader r)
        {
            if (Encoding.ASCII.GetString(r.ReadBytes(4)) != Signature)
                return null;
            Block block = new Block { RowCount = r.ReadInt32(), RowBytes = r.ReadInt32(), Logging = r.ReadBoolean(), Redefinition = r.ReadBoolean(), Header = r.ReadString() };
            for (short i = r.ReadInt16(); i > 0; i--)
            {
                ColumnDefinition column;
                byte type = r.ReadByte();
                string id = r.ReadString();
                bool infrequent = r.ReadBoolean();
                if (type == (byte)ManagedColumnTypes.ColumnTypeDelta)
                {
                    DeltaDefinition delta = new DeltaDefinition();
                    delta.SetPrecision(r.ReadDouble());
                    delta.SetMaxDelta(r.ReadDouble());
                    column = delta;
                }
                else
                {
                    ChoiceDefinition choice = new ChoiceDefinition();
                    for (short n = r.ReadInt16(); n > 0; n--)
                        choice.AddChoice(r.ReadString());
                    column = choice;
                }
                column.SetID(id);
                column.SetInfrequentlyChangesFlag(infrequent);
                block.Columns.Add(column);
            }
            return block;
        }
    }

    public class BinaryWriter
    {
        private FileStream stream;
        private System.IO.BinaryWriter writer;
        private Block block = new Block();
        private long blockStart, rowsStart;
        private bool locked;
        private ColumnValue[] values;

        // strConnectionInfo: WorkingFolder="..";FileName="..";... (the whole string is kept as the block header).
        public ManagedErrorCodes Open(string strConnectionInfo)
        {
            string folder = BinaryProcessor.Setting(strConnectionInfo, "WorkingFolder");
            string fileName = BinaryProcessor.Setting(strConnectionInfo, "FileName");
            if (string.IsNullOrEmpty(fileName))
                return ManagedErrorCodes.ErrorCodeInvalidConnectInfo;
            try
            {
                stream = new FileStream(Path.Combine(folder ?? "", fileName), FileMode.OpenOrCreate, FileAccess.ReadWrite);
            }
            catch (IOException)
            {
                return ManagedErrorCodes.ErrorCodeOpenFailure;
            }
            blockStart = stream.Seek(0, SeekOrigin.End);
            writer = new System.IO.BinaryWriter(stream, Encoding.UTF8);
            block = new Block { Header = strConnectionInfo, Redefinition = blockStart > 0 };
            locked = false;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        public void ActivateLogging(bool bLog) { block.Logging = bLog; }

        // This stand-in keeps no external log.
        public void ActivateExternalLogging(bool bLog) { }

        public bool IsOpen() { return stream != null; }

        public ManagedErrorCodes DefineColumn(ref short pPosition, ColumnDefinition rColumnDef)
        {
            if (locked)
                return ManagedErrorCodes.ErrorCodeDefinitionsLocked;
            block.Columns.Add(rColumnDef);
            pPosition = (short)(block.Columns.Count - 1);
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        // Writes the block header; rows can be written from now on.
        public ManagedErrorCodes LockDefinitions()
        {
            if (!IsOpen() || locked)
                return ManagedErrorCodes.ErrorCodeInvalidRequest;
            block.Write(writer);
            rowsStart = stream.Position;
            values = new ColumnValue[block.Columns.Count];
            locked = true;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        // The value stays set for the following rows until it is set again.
        public ManagedErrorCodes SetColumn(short nPosition, ColumnValue rColumnValue)
        {
            if (!locked)
                return ManagedErrorCodes.ErrorCodeMissingColumnDefinitions;
            if (nPosition < 0 || nPosition >= values.Length)
                return ManagedErrorCodes.ErrorCodeOutOfRange;
            values[nPosition] = rColumnValue;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        public ManagedErrorCodes Write()
        {
            if (!locked)
                return ManagedErrorCodes.ErrorCodeMissingColumnDefinitions;
            for (int i = 0; i < values.Length; i++)
            {
                ColumnValue value = values[i];
                writer.Write((byte)(value == null || value.IsNull() ? 0 : 1));
                if (value == null || value.IsNull())
                    continue;
                if (block.Columns[i] is DeltaDefinition)
                {
                    double number = 0;
                    ManagedErrorCodes error = value.GetValue(ref number);
                    if (error != ManagedErrorCodes.ErrorCodeSuccess)
                        return error;
                    writer.Write(number);
                }
                else
                {
                    string text = string.Empty;
                    value.GetValue(ref text);
                    writer.Write(text);
                }
            }
            block.RowCount++;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        // Puts the row count and size in the block header and flushes the file.
        public ManagedErrorCodes Commit()
        {
            if (!locked)
                return ManagedErrorCodes.ErrorCodeInvalidRequest;
            long end = stream.Position;
            block.RowBytes = (int)(end - rowsStart);
            stream.Position = blockStart + 4;
            writer.Write(block.RowCount);
            writer.Write(block.RowBytes);
            stream.Position = end;
            writer.Flush();
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        public ManagedErrorCodes Close()
        {
            if (!IsOpen())
                return ManagedErrorCodes.ErrorCodeInvalidRequest;
            if (locked)
                Commit();
            writer.Close();
            stream = null;
            locked = false;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }
    }

    public class BinaryReader
    {
        private FileStream stream;
        private System.IO.BinaryReader reader;
        private Block block;
        private int rowsRead;
        private object[] values;
        private double[] originals, encodeds, bases;

        // strConnectionInfo: FileName="..";Offset="..", the file being in strWorkingFolder.
        public ManagedErrorCodes Open(string strWorkingFolder, string strConnectionInfo)
        {
            string fileName = BinaryProcessor.Setting(strConnectionInfo, "FileName");
            int offset;
            if (string.IsNullOrEmpty(fileName) || !int.TryParse(BinaryProcessor.Setting(strConnectionInfo, "Offset") ?? "0", out offset))
                return ManagedErrorCodes.ErrorCodeInvalidConnectInfo;
            try
            {
                stream = new FileStream(Path.Combine(strWorkingFolder ?? "", fileName), FileMode.Open, FileAccess.Read);
            }
            catch (FileNotFoundException)
            {
                return ManagedErrorCodes.ErrorCodeFileNotFound;
            }
            catch (IOException)
            {
                return ManagedErrorCodes.ErrorCodeOpenFailure;
            }
            reader = new System.IO.BinaryReader(stream, Encoding.UTF8);
            stream.Position = offset;
            block = offset < stream.Length ? Block.Read(reader) : null;
            if (block == null)
            {
                Close();
                return ManagedErrorCodes.ErrorCodeSignatureMismatch;
            }
            rowsRead = 0;
            int n = block.Columns.Count;
            values = new object[n];
            originals = new double[n];
            encodeds = new double[n];
            bases = new double[n];
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        public void Close()
        {
            if (reader != null)
                reader.Close();
            reader = null;
            stream = null;
        }

        public bool IsOpen() { return stream != null; }

        public bool IsLoggingOn() { return block != null && block.Logging; }

        public bool IsRedefinition() { return block != null && block.Redefinition; }

        public short GetDefinitionCount() { return (short)(block == null ? 0 : block.Columns.Count); }

        public ManagedErrorCodes GetColumnID(short nPosition, ref string strColumnID)
        {
            if (block == null || nPosition < 0 || nPosition >= block.Columns.Count)
                return ManagedErrorCodes.ErrorCodeOutOfRange;
            strColumnID = block.Columns[nPosition].ID;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        public ManagedErrorCodes GetColumnDefinition(short nPosition, ref ColumnDefinition pColumnDef)
        {
            if (block == null || nPosition < 0 || nPosition >= block.Columns.Count)
                return ManagedErrorCodes.ErrorCodeOutOfRange;
            pColumnDef = block.Columns[nPosition];
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        // Reads the next row of the block.
        public ManagedErrorCodes Read()
        {
            if (!IsOpen())
                return ManagedErrorCodes.ErrorCodeInvalidRequest;
            if (rowsRead >= block.RowCount)
                return ManagedErrorCodes.ErrorCodeEndOfFile;
            for (int i = 0; i < values.Length; i++)
            {
                if (reader.ReadByte() == 0)
                {
                    values[i] = null;
                    continue;
                }
                if (block.Columns[i] is DeltaDefinition delta)
                {
                    double original = reader.ReadDouble(), precision = delta.GetPrecision();
                    double baseValue = values[i] is double previous ? previous : 0.0;
                    double encoded = precision > 0 ? Math.Round((original - baseValue) / precision) : original - baseValue;
                    originals[i] = original;
                    bases[i] = baseValue;
                    encodeds[i] = encoded;
                    values[i] = precision > 0 ? baseValue + encoded * precision : original;
                }
                else
                {
                    values[i] = reader.ReadString();
                }
            }
            rowsRead++;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        public ManagedErrorCodes GetColumn(short nPosition, ref ColumnValue pColumnValue)
        {
            if (values == null || nPosition < 0 || nPosition >= values.Length)
                return ManagedErrorCodes.ErrorCodeOutOfRange;
            object value = values[nPosition];
            pColumnValue = value == null ? new ColumnValue() : value is double d ? new ColumnValue(d) : new ColumnValue((string)value);
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        public ManagedErrorCodes GetOriginalValue(short nPosition, ref ColumnValue pOriginalValue)
        {
            return Number(originals, nPosition, ref pOriginalValue);
        }

        public ManagedErrorCodes GetEncodedValue(short nPosition, ref ColumnValue pEncodedValue)
        {
            return Number(encodeds, nPosition, ref pEncodedValue);
        }

        public ManagedErrorCodes GetBaseValue(short nPosition, ref ColumnValue pBaseValue)
        {
            return Number(bases, nPosition, ref pBaseValue);
        }

        private ManagedErrorCodes Number(double[] numbers, short nPosition, ref ColumnValue value)
        {
            if (numbers == null || nPosition < 0 || nPosition >= numbers.Length)
                return ManagedErrorCodes.ErrorCodeOutOfRange;
            value = new ColumnValue(numbers[nPosition]);
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        // Walks the whole file from its start and lists where each block begins.
        public void DetermineAllDataBlocks(ref DataBlockArray dataBlockArray)
        {
            if (!IsOpen())
                return;
            if (dataBlockArray == null)
                dataBlockArray = new DataBlockArray();
            dataBlockArray.Offsets.Clear();
            long position = stream.Position, offset = 0;
            while (offset < stream.Length)
            {
                stream.Position = offset;
                Block next = Block.Read(reader);
                if (next == null)
                    break;
                dataBlockArray.Offsets.Add((int)offset);
                offset = stream.Position + next.RowBytes;
            }
            stream.Position = position;
        }
    }
}
