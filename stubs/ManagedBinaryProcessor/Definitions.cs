// Stands in for the ManagedBinaryProcessor library (a C++/CLI wrapper over the native EvenByteDelta library,
// which is not to be had): error codes, column types, column definitions, column values and data block lists,
// with the names 006_BinaryTools uses. Numbers of the error codes follow 005's Defs.cs.
using System.Collections.Generic;
using System.Globalization;

namespace ManagedBinaryProcessor
{
    public enum ManagedErrorCodes
    {
        ErrorCodeSuccess = 0,
        ErrorCodeFileNotFound = 100,
        ErrorCodeInvalidRequest = 101,
        ErrorCodeOutOfRange = 102,
        ErrorCodeOpenFailure = 103,
        ErrorCodeInvalidConnectInfo = 104,
        ErrorCodeSignatureMismatch = 111,
        ErrorCodeValueNotANumber = 112,
        ErrorCodeMissingColumnDefinitions = 115,
        ErrorCodeDefinitionsLocked = 117,
        ErrorCodeEndOfFile = 998
    }

    public enum ManagedColumnTypes
    {
        ColumnTypeDelta = 0,
        ColumnTypeChoice = 1
    }

    public abstract class ColumnDefinition
    {
        internal string ID = string.Empty;
        private bool infrequentlyChanges;

        public abstract ManagedColumnTypes GetColumnType();

        public void SetID(string id) { ID = id; }

        public void SetInfrequentlyChangesFlag(bool bInfrequentlyChanges) { infrequentlyChanges = bInfrequentlyChanges; }

        public bool GetInfrequentlyChangesFlag() { return infrequentlyChanges; }
    }

    /// <summary>Numeric column stored as deltas from the previous value, rounded to the precision (0: exact).</summary>
    public class DeltaDefinition : ColumnDefinition
    {
        private double precision, maxDelta;

        public override ManagedColumnTypes GetColumnType() { return ManagedColumnTypes.ColumnTypeDelta; }

        public void SetPrecision(double dPrecision) { precision = dPrecision; }

        public double GetPrecision() { return precision; }

        public void SetMaxDelta(double dMaxDelta) { maxDelta = dMaxDelta; }

        public double GetMaxDelta() { return maxDelta; }
    }

    /// <summary>Text column with a list of choices.</summary>
    public class ChoiceDefinition : ColumnDefinition
    {
        internal readonly List<string> Choices = new List<string>();

        public override ManagedColumnTypes GetColumnType() { return ManagedColumnTypes.ColumnTypeChoice; }

        public void AddChoice(string choice) { Choices.Add(choice); }

        public short GetChoiceCount() { return (short)Choices.Count; }

        public ManagedErrorCodes GetChoice(short position, ref string choice)
        {
            if (position < 0 || position >= Choices.Count)
                return ManagedErrorCodes.ErrorCodeOutOfRange;
            choice = Choices[position];
            return ManagedErrorCodes.ErrorCodeSuccess;
        }
    }

    /// <summary>A cell: a number, a text or nothing (null). GetValue of a null cell leaves the argument as it is.</summary>
    public class ColumnValue
    {
        internal readonly object Value;

        public ColumnValue() { }

        public ColumnValue(double value) { Value = value; }

        public ColumnValue(string value) { Value = value; }

        public bool IsNull() { return Value == null; }

        public ManagedErrorCodes GetValue(ref double value)
        {
            if (Value is double d)
                value = d;
            else if (Value is string s && !double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out value))
                return ManagedErrorCodes.ErrorCodeValueNotANumber;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }

        public ManagedErrorCodes GetValue(ref string value)
        {
            if (Value is double d)
                value = d.ToString("R", CultureInfo.InvariantCulture);
            else if (Value is string s)
                value = s;
            return ManagedErrorCodes.ErrorCodeSuccess;
        }
    }

    /// <summary>Offsets of the data blocks of a file.</summary>
    public class DataBlockArray
    {
        internal readonly List<int> Offsets = new List<int>();

        public int GetSize() { return Offsets.Count; }

        public int GetOffset(int position) { return Offsets[position]; }
    }

    public class BinaryProcessor
    {
        public static BinaryWriter CreateWriter(string format)
        {
            return format == "EvenByteDelta" ? new BinaryWriter() : null;
        }

        public static BinaryReader CreateReader(string format)
        {
            return format == "EvenByteDelta" ? new BinaryReader() : null;
        }

        // Connection info is Key="value";Key="value"...
        internal static string Setting(string connectionInfo, string key)
        {
            var match = System.Text.RegularExpressions.Regex.Match(connectionInfo ?? "", "(?:^|;)\\s*" + key + "=\"([^\"]*)\"");
            return match.Success ? match.Groups[1].Value : null;
        }
    }
}
