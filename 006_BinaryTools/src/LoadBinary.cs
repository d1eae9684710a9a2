using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.IO;
using ManagedBinaryProcessor;

namespace BinaryTools
{
    /// <summary>
    /// Holds the meta data necessary for translating binary data into field data sets.
    /// </summary>
    public struct BinaryInfo
    {
        // Column names of binary data in the binary file.
        public string LatitudeColumnName;
        public string LongitudeColumnName;
        public string HeadingColumnName;
        public string MeterColumnName;
        public string MeterSourceUOM;
        public string DeltaDistanceColumnName;
        public string ElapsedTimeColumnName;
        public int LogInterval;
        public double EquipmentWidth;
        public object Representation;
        /// <summary>
        /// LoadData requires this to be non-null when meter data is created, because it iterates
        /// the list on every row.
        /// </summary>
        public List<SectionInfo> SectionInfos;

        public BinaryInfo(string latitudeColumnName,
            string longitudeColumnName,
            string headingColumnName,
            string meterColumnName,
            string meterSourceUOM,
            string deltaDistanceColumnName,
            string elapsedTimeColumnName,
            int logInterval,
            double equipmentWidth,
            object representation,
            List<SectionInfo> sectionInfos)
        {
            LatitudeColumnName = latitudeColumnName;
            LongitudeColumnName = longitudeColumnName;
            HeadingColumnName = headingColumnName;
            MeterColumnName = meterColumnName;
            MeterSourceUOM = meterSourceUOM;
            DeltaDistanceColumnName = deltaDistanceColumnName;
            ElapsedTimeColumnName = elapsedTimeColumnName;
            LogInterval = logInterval;
            EquipmentWidth = equipmentWidth;
            Representation = representation;
            SectionInfos = sectionInfos;
        }
    }

    /// <summary>
    /// Binary section offsets. Sections can turn on and off during logging.
    /// </summary>
    public struct SectionInfo
    {
        public int SectionId;
        /// <summary>
        /// RecordingStatus is filled in for each row from the RecordingStatusColumnName column, so
        /// each stored copy holds one row's status.
        /// </summary>
        public string RecordingStatus;
        public string RecordingStatusColumnName;
        public double SectionWidth;
        public double LateralOffset;

        public SectionInfo(int sectionId, string recordingStatus, string recordingStatusColumnName, double sectionWidth, double lateralOffset)
        {
            SectionId = sectionId;
            RecordingStatus = recordingStatus;
            RecordingStatusColumnName = recordingStatusColumnName;
            SectionWidth = sectionWidth;
            LateralOffset = lateralOffset;
        }
    }

    public class LoadBinary
    {
        private ManagedBinaryProcessor.BinaryReader _reader; // Reader for the EvenByteDelta binary format
        private BinaryInfo _binaryInfo;                 // Binary data meta data name
        private bool _createMeterData;                  // Flag indicates if meter data should be created.
        /// <summary>
        /// This counts rows loaded during the current read and serves as the row index into
        /// BinaryData.
        /// </summary>
        private int _lastRowWritten = -1;

        public LoadBinary()
        {
        }

        public LoadBinary(string filename, int filePosition, EvenByteDeltaSet binarySet)
        {
            // Without BinaryInfo, only the file columns are loaded and no meter or section data is
            // made.
            ReadFile(filename, filePosition, binarySet);
        }

        public LoadBinary(string filename, int filePosition, EvenByteDeltaSet binarySet, BinaryInfo binaryInfo)
        {
            // Meter data is created whenever this constructor is used, so the binaryInfo column
            // names must all exist in the file.
            _createMeterData = true;
            _binaryInfo = binaryInfo;
            ReadFile(filename, filePosition, binarySet);
        }

        /// <summary>
        /// Retrieves the column names for the specified binary file.
        /// </summary>
        /// <param name="filename">The fully qualified resolved path to the binary file to read.</param>
        /// <returns>A list of column names.</returns>
        public List<string> GetColumns(string filename)
        {
            // Open the first offset in the file.
            OpenReader(filename, "0");
            List<string> columns = new List<string>();

            // Read the first record to get the column definitions.
            if (IsReaderOpen())
            {
                string columnName = string.Empty;
                // The definition count is read before the first Read, yet column ids are only
                // taken after one record has been read successfully; an empty file returns an
                // empty list.
                short definitionCount = _reader.GetDefinitionCount();
                if (_reader.Read() == ManagedErrorCodes.ErrorCodeSuccess)
                {
                    for (short column = 0; column < definitionCount; column++)
                    {
                        _reader.GetColumnID(column, ref columnName);
                        columns.Add(columnName);
                    }
                }
            }

            return columns;
        }

        /// <summary>
        /// Opens a binary file and finds the offsets contained in that file.
        /// </summary>
        /// <param name="filename">Fully qualified name of the binary file.</param>
        /// <returns>List of offset integers.</returns>
        public List<int> LoadOffsets(string filename)
        {
            // Open the first offset in the file.
            OpenReader(filename, "0");
            List<int> offsets = new List<int>();

            if (IsReaderOpen())
            {
                offsets.Clear();
                DataBlockArray offsetList = new DataBlockArray();
                _reader.DetermineAllDataBlocks(ref offsetList);
                // When the reader returns no block array, the file is treated as a single block at
                // offset 0.
                if (offsetList != null)
                {
                    for (int item = 0; item < offsetList.GetSize(); item++)
                    {
                        offsets.Add(offsetList.GetOffset(item));
                    }
                }
                else
                {
                    offsets.Add(0);
                }
            }

            return offsets;
        }

        /// <summary>
        /// Read the given binary file and add the data to the given survey data set.
        /// </summary>
        /// <param name="filename">The fully qualified resolved path to the binary file</param>
        /// <param name="filePosition">Offset within the binary file to start reading</param>
        /// <param name="binarySet">Data set to populate with the binary data</param>
        private void ReadFile(string filename, int filePosition, EvenByteDeltaSet binarySet)
        {
            if (OpenReader(filename, filePosition.ToString()))
            {
                LoadData(binarySet);
            }

            // The reader is closed even when opening failed, so a half-opened reader is never left
            // behind.
            CloseReader();
        }

        /// <summary>
        /// Open the given binary file for reading.
        /// </summary>
        /// <param name="fileName">Fully qualified resolved path and file name of the binary file.</param>
        /// <param name="offset">Offset within the binary file to start reading.</param>
        /// <returns>True if the given file is top be read, false otherwise.</returns>
        private bool OpenReader(string fileName, string offset)
        {
            // Any earlier reader is closed first, so only one file is held open by this instance.
            CloseReader();

            _reader = BinaryProcessor.CreateReader("EvenByteDelta");
            if (_reader == null)
            {
                // Failures are reported with a message box and not an exception, and the caller
                // only sees a false return.
                MessageBox.Show("The binary reader could not be created.");
            }
            else    // Open the file for reading.
            {
                string workingFolder = Path.GetDirectoryName(fileName);
                string metaData = "FileName=\"" + Path.GetFileName(fileName) + "\";Offset=\"" + offset + "\"";

                ManagedErrorCodes errorCode = _reader.Open(workingFolder, metaData);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred opening the binary file for reading. Error: " + errorCode);
                    CloseReader();
                }
            }

            return IsReaderOpen();
        }

        /// <summary>
        /// Reads all the records from a binary file and creates and fill a Data set with all the records found.
        /// </summary>
        /// <param name="binarySet">Resultant results of reading all the records of a binary file.</param>
        private void LoadData(EvenByteDeltaSet binarySet)
        {
            Cursor.Current = Cursors.WaitCursor;
            short columnCount = _reader.GetDefinitionCount();
            // Row numbers restart for each read, so binarySet must not already hold rows;
            // otherwise _lastRowWritten would point at the wrong rows.
            _lastRowWritten = -1;

            // Column definitions are created while reading the first record.
            bool firstRead = true;

            // Read the rows and store the results in the data set.
            while (_reader.Read() == ManagedErrorCodes.ErrorCodeSuccess)
            {
                _lastRowWritten++;
                DataRow newRow = binarySet.BinaryData.NewBinaryRecordRow();

                // The row is added before its values are set, because StoreColumnValue finds the
                // row's binary data by index in BinaryData.
                binarySet.BinaryData.AddBinaryRecordRow(newRow);
                newRow.BeginEdit();

                // Add all the columns defined in this binary file.
                for (short columnPos = 0; columnPos < columnCount; columnPos++)
                {
                    if (firstRead)
                    {
                        // Definitions are added on the first record only, so the definitions row
                        // index equals the column position. StoreColumnValue depends on that when
                        // it reads the column type.
                        DefineColumn(columnPos, binarySet);
                    }

                    StoreColumnValue(columnPos, _lastRowWritten, newRow, binarySet);
                }

                // Add spatial columns to the data table. Latitude, Longitude,
                // Heading and Delta Distance are not required fields for all 
                // equipment so we need to be able to create the best data for 
                // for binary data translation.
                // DefinitionsRow(ID, InfrequentlyChanges, ColumnType, MaxDelta, Precision, Choices)
                if (_createMeterData)
                {
                    if (firstRead)
                    {
                        // Regular row for all columns except the sections.
                        binarySet.Tables.Add("SectionData");
                        // These definition rows come after the file columns, and the table's typed
                        // column layout is assumed to already hold these six names.
                        binarySet.ColumnDefinitions.AddDefinitionsRow(BinaryColumns.LatitudeColumn.ToString(), false, "Delta", 0, 0, string.Empty);
                        binarySet.ColumnDefinitions.AddDefinitionsRow(BinaryColumns.LongitudeColumn.ToString(), false, "Delta", 0, 0, string.Empty);
                        binarySet.ColumnDefinitions.AddDefinitionsRow(BinaryColumns.DeltaDistanceColumn.ToString(), false, "Delta", 0, 0, string.Empty);
                        binarySet.ColumnDefinitions.AddDefinitionsRow(BinaryColumns.HeadingColumn.ToString(), false, "Delta", 0, 0, string.Empty);
                        binarySet.ColumnDefinitions.AddDefinitionsRow(BinaryColumns.MeterColumn.ToString(), false, "Delta", 0, 0, string.Empty);
                        binarySet.ColumnDefinitions.AddDefinitionsRow(BinaryColumns.ElapsedTimeColumn.ToString(), false, "Delta", 0, 0, string.Empty);

                        // There is one SectionData column per section, named "Section" plus the
                        // id; duplicate section ids would fail when the column is added.
                        foreach (SectionInfo sectionInfo in _binaryInfo.SectionInfos)
                        {
                            binarySet.Tables["SectionData"].Columns.Add("Section" + sectionInfo.SectionId, typeof(SectionInfo));
                        }
                    }

                    // Fill values.
                    newRow[BinaryColumns.LatitudeColumn.ToString()] = newRow.IsNull(_binaryInfo.LatitudeColumnName) ? (object)DBNull.Value : double.Parse(newRow[_binaryInfo.LatitudeColumnName].ToString());
                    newRow[BinaryColumns.LongitudeColumn.ToString()] = newRow.IsNull(_binaryInfo.LongitudeColumnName) ? (object)DBNull.Value : double.Parse(newRow[_binaryInfo.LongitudeColumnName].ToString());
                    newRow[BinaryColumns.DeltaDistanceColumn.ToString()] = newRow.IsNull(_binaryInfo.DeltaDistanceColumnName) ? (object)DBNull.Value : double.Parse(newRow[_binaryInfo.DeltaDistanceColumnName].ToString());
                    newRow[BinaryColumns.HeadingColumn.ToString()] = newRow.IsNull(_binaryInfo.HeadingColumnName) ? (object)DBNull.Value : double.Parse(newRow[_binaryInfo.HeadingColumnName].ToString());
                    newRow[BinaryColumns.MeterColumn.ToString()] = newRow.IsNull(_binaryInfo.MeterColumnName) ? (object)DBNull.Value : double.Parse(newRow[_binaryInfo.MeterColumnName].ToString());
                    // Elapsed time is parsed as an int, so a stored fractional value throws a
                    // FormatException.
                    newRow[BinaryColumns.ElapsedTimeColumn.ToString()] = newRow.IsNull(_binaryInfo.ElapsedTimeColumnName) ? (object)DBNull.Value : int.Parse(newRow[_binaryInfo.ElapsedTimeColumnName].ToString());

                    // Add section columns.
                    DataRow sectionRow = binarySet.Tables["SectionData"].NewRow();

                    // Add a new record with the section status and what offsets the sections.
                    binarySet.Tables["SectionData"].Rows.Add(sectionRow);
                    sectionRow.BeginEdit();

                    foreach (SectionInfo sectionInfo in _binaryInfo.SectionInfos)
                    {
                        // SectionInfo is a struct, so this changes a copy and the shared template
                        // list keeps its original status.
                        SectionInfo tempSectionInfo = sectionInfo;
                        tempSectionInfo.RecordingStatus = newRow[sectionInfo.RecordingStatusColumnName].ToString();
                        sectionRow["Section" + sectionInfo.SectionId] = tempSectionInfo;
                    }

                    // AcceptChanges marks the row as unchanged, so loaded data is not reported as
                    // pending edits.
                    sectionRow.AcceptChanges();
                }

                firstRead = false;
                newRow.AcceptChanges();
            }

            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Define the given column.
        /// </summary>
        /// <param name="columnPosition">Column to define.</param>
        /// <param name="binarySet">Container to hold the column definition.</param>
        private void DefineColumn(short columnPosition, EvenByteDeltaSet binarySet)
        {
            string columnId = string.Empty;
            bool infrequentlyChanging;
            double maxDelta = 0;
            double precision = 0;
            string choices = string.Empty;
            string columnType;
            ColumnDefinition columnDefinition = null;
            // After an error, the empty id is still used to add a definition row.
            ManagedErrorCodes errorCode = _reader.GetColumnID(columnPosition, ref columnId);
            if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
            {
                MessageBox.Show("An error occurred getting the column id from the binary reader. ErrorCode: " + errorCode);
            }

            _reader.GetColumnDefinition(columnPosition, ref columnDefinition);
            // A failed GetColumnDefinition leaves columnDefinition null, and this line then
            // throws.
            ManagedColumnTypes columnDataType = columnDefinition.GetColumnType();

            if (columnDataType == ManagedColumnTypes.ColumnTypeChoice)
            {
                columnType = "Choice";
                ChoiceDefinition currentColumn = columnDefinition as ChoiceDefinition;

                if (currentColumn != null)
                {
                    for (short choice = 0; choice < currentColumn.GetChoiceCount(); choice++)
                    {
                        string choiceItem = string.Empty;
                        currentColumn.GetChoice(choice, ref choiceItem);
                        if (choice > 0)
                        {
                            // The choices are joined with commas, which is the same form
                            // SaveBinary splits on.
                            choices += ",";
                        }

                        choices += choiceItem;
                    }
                }
            }
            else
            {
                DeltaDefinition currentColumn = columnDefinition as DeltaDefinition;
                columnType = "Delta";

                if (currentColumn != null)
                {
                    maxDelta = currentColumn.GetMaxDelta();
                    precision = currentColumn.GetPrecision();
                }
            }

            infrequentlyChanging = columnDefinition.GetInfrequentlyChangesFlag();
            binarySet.ColumnDefinitions.AddDefinitionsRow(columnId, infrequentlyChanging, columnType, maxDelta, precision, choices);
        }

        /// <summary>
        /// Store the given column value in the given data table row.
        /// </summary>
        /// <param name="columnPosition">Column in the binary input file and the data table row.</param>
        /// <param name="rowPosition">Row in the binary data container.</param>
        /// <param name="dataRow">Row in the data table to store the value.</param>
        /// <param name="binarySet">Data container to hold the binary data.</param>
        private void StoreColumnValue(short columnPosition, int rowPosition, DataRow dataRow, EvenByteDeltaSet binarySet)
        {
            ColumnValue columnValue = new ColumnValue();
            ColumnValue originalValue = new ColumnValue();
            ColumnValue encodedValue = new ColumnValue();
            ColumnValue baseValue = new ColumnValue();

            string columnString = string.Empty;
            double originalDouble = 0;
            double encodedDouble = 0;
            double columnDouble = 0;
            double baseDouble = 0;

            ManagedErrorCodes errorCode = _reader.GetColumn(columnPosition, ref columnValue);
            if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
            {
                MessageBox.Show("An error occurred getting a column value from the binary reader. ErrorCode: " + errorCode);
            }

            // Fill the data table column.
            if (binarySet.ColumnDefinitions[columnPosition].ColumnType == "Delta")
            {
                errorCode = columnValue.GetValue(ref columnDouble);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred reading a numeric value from a column. ErrorCode: " + errorCode);
                }

                // A null value leaves the cell as DBNull, while the binary detail below is still
                // recorded.
                if (!columnValue.IsNull())
                {
                    dataRow[columnPosition] = columnDouble;
                }

                // Store binary data preprocessed in the dataRow of the container.
                errorCode = _reader.GetOriginalValue(columnPosition, ref originalValue);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred getting the original value from the binary reader. ErrorCode: " + errorCode);
                }

                errorCode = originalValue.GetValue(ref originalDouble);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred reading a numeric value from a column. ErrorCode: " + errorCode);
                }

                errorCode = _reader.GetEncodedValue(columnPosition, ref encodedValue);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred getting the encoded value from the binary reader. ErrorCode: " + errorCode);
                }

                errorCode = encodedValue.GetValue(ref encodedDouble);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred reading a numeric value from a column. ErrorCode: " + errorCode);
                }

                errorCode = _reader.GetBaseValue(columnPosition, ref baseValue);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred getting the base value from the binary reader. ErrorCode: " + errorCode);
                }

                errorCode = baseValue.GetValue(ref baseDouble);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred reading a numeric value from a column. ErrorCode: " + errorCode);
                }

                // The original, encoded and base values keep the raw delta encoding next to the
                // decoded value, and errors above leave their defaults of zero.
                BinaryColumnData binaryData = new BinaryColumnData(originalDouble, encodedDouble, baseDouble, columnDouble, _reader.IsRedefinition(), _reader.IsLoggingOn());
                binarySet.BinaryData.SetBinaryColumnData(rowPosition, columnPosition, binaryData);
            }
            else
            {
                errorCode = columnValue.GetValue(ref columnString);
                if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                {
                    MessageBox.Show("An error occurred reading a string value from a column. ErrorCode: " + errorCode);
                }

                if (!columnValue.IsNull())
                {
                    dataRow[columnPosition] = columnString;
                }
            }
        }

        private bool IsReaderOpen()
        {
            return ((_reader != null) && _reader.IsOpen());
        }

        private void CloseReader()
        {
            if (IsReaderOpen())
            {
                _reader.Close();
            }
        }
    }
}
