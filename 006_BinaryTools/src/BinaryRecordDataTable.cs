/*
 * Extends DataTable with a second store of BinaryColumnData objects, addressed by row and column
 * position, kept apart from the ordinary DataRow values. SetBinaryColumnData grows that store on
 * demand. GetBinaryColumnData returns null for any slot never filled. Both reject positions
 * outside the table's current rows and columns. Column adds, removals, renames and type changes go
 * through methods that raise ColumnSchemaChanging so a listener can follow the schema. Rename and
 * type-change failures are shown in a message box instead of being thrown.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Collections;
using System.Windows.Forms;

namespace BinaryTools
{
    public class BinaryRecordDataTable : DataTable, IEnumerable
    {
        #region Public Constructors

        // Creates a new, empty BinaryRecordDataTable
        public BinaryRecordDataTable()
            : base("BinaryRecord")
        {
        }

        /// <summary>
        /// Copies table-level settings only, not columns or rows. CaseSensitive, Locale and
        /// Namespace are copied only where the source overrides its DataSet's value, so table must
        /// belong to a DataSet.
        /// </summary>
        public BinaryRecordDataTable(DataTable table)
            : base(table.TableName)
        {
            if (table.CaseSensitive != table.DataSet.CaseSensitive)
                this.CaseSensitive = table.CaseSensitive;
            if (table.Locale.ToString() != table.DataSet.Locale.ToString())
                this.Locale = table.Locale;
            if (table.Namespace != table.DataSet.Namespace)
                this.Namespace = table.Namespace;
            this.Prefix = table.Prefix;
            this.MinimumCapacity = table.MinimumCapacity;
            this.DisplayExpression = table.DisplayExpression;
        }

        #endregion

        #region Public Properties

        // Number of rows
        public int RowCount
        {
            get
            {
                return this.Rows.Count;
            }
        }

        // Number of Columns
        public int ColumnCount
        {
            get
            {
                return this.Columns.Count;
            }
        }

        /// <summary>
        /// SetBinaryColumnData fills this as one inner ArrayList per row position, each holding a
        /// BinaryColumnData per column position; assigning this property swaps out the whole cell
        /// store.
        /// </summary>
        public ArrayList BinaryColumnDataArray
        {
            get { return this._binaryColumnDataArray; }
            set { _binaryColumnDataArray = value; }
        }

        #endregion

        #region Public Indexers

        // Get a result row by 0-based index
        public DataRow this[int index]
        {
            get
            {
                return this.Rows[index];
            }
        }

        #endregion

        #region Public Methods

        public IEnumerator GetEnumerator()
        {
            return this.Rows.GetEnumerator();
        }

        // Appends an already constructed row to this table
        public void AddBinaryRecordRow(DataRow row)
        {
            this.Rows.Add(row);
        }

        // Creates a new row
        public DataRow NewBinaryRecordRow()
        {
            return this.NewRow();
        }

        // Removes the specified row from this table
        public void RemoveBinaryRecordRow(DataRow row)
        {
            this.Rows.Remove(row);
        }

        public void AddBinaryColumn(string columnName, Type columnType)
        {
            DataColumn newColumn = new DataColumn(columnName, columnType);
            // Raised before the column is added and carries the index it is about to take, e.g. 3
            // when the table already has three columns.
            if (this.ColumnSchemaChanging != null)
                this.ColumnSchemaChanging(this, new ColumnSchemaChangingEventArgs(System.ComponentModel.CollectionChangeAction.Add, newColumn, Columns.Count));
            this.Columns.Add(newColumn);
        }

        public void RemoveBinaryColumn(int columnIndex)
        {
            // Raised while the column is still in the collection, so handlers can read it at its
            // old index.
            if (this.ColumnSchemaChanging != null)
                this.ColumnSchemaChanging(this, new ColumnSchemaChangingEventArgs(System.ComponentModel.CollectionChangeAction.Remove, this.Columns[columnIndex], columnIndex));
            this.Columns.RemoveAt(columnIndex);
        }

        public void SetBinaryColumnType(int columnIndex, Type columnType)
        {
            // This throwaway column only carries the requested type into the event. Assigning
            // DataType to a column that already holds data can throw; that lands in the catch, and
            // the event is then skipped.
            DataColumn newColumn = new DataColumn(this.Columns[columnIndex].ColumnName, columnType);
            try
            {
                this.Columns[columnIndex].DataType = newColumn.DataType;
                if (this.ColumnSchemaChanging != null)
                    this.ColumnSchemaChanging(this, new ColumnSchemaChangingEventArgs(System.ComponentModel.CollectionChangeAction.Refresh, newColumn, columnIndex));
            }
            catch (Exception e)
            {
                // Errors are shown to the user and swallowed, so callers get no exception and
                // cannot assume the type changed.
                MessageBox.Show(e.Message);
            }
        }

        public void SetBinaryColumnName(int columnIndex, string columnName)
        {
            // As in SetBinaryColumnType, the event carries a new column with the new name and the
            // existing type, and it is raised only after the rename succeeds.
            DataColumn newColumn = new DataColumn(columnName, this.Columns[columnIndex].DataType);
            try
            {
                this.Columns[columnIndex].ColumnName = newColumn.ColumnName;
                if (this.ColumnSchemaChanging != null)
                    this.ColumnSchemaChanging(this, new ColumnSchemaChangingEventArgs(System.ComponentModel.CollectionChangeAction.Refresh, newColumn, columnIndex));
            }
            catch (Exception e)
            {
                // A duplicate or invalid name ends up here; the column keeps its old name and no
                // event is raised.
                MessageBox.Show(e.Message);
            }
        }

        public void SetBinaryColumnData(int row, int column, BinaryColumnData data)
        {
            // Bounds come from the DataTable's own rows and columns, not from the cell store,
            // which may be shorter.
            if (row < 0 || row >= this.RowCount)
                throw new ArgumentOutOfRangeException("row");
            if (column < 0 || column >= this.ColumnCount)
                throw new ArgumentOutOfRangeException("column");

            // Grows the store lazily: setting row 2 while the store holds no rows appends three
            // empty inner lists, for rows 0 to 2.
            while (row >= this.BinaryColumnDataArray.Count)
                BinaryColumnDataArray.Add(new ArrayList());

            ArrayList columnData = this.BinaryColumnDataArray[row] as ArrayList;
            // Pads the row's list with nulls up to the column; column 4 on an empty list adds five
            // entries so that index 4 exists.
            while (column >= columnData.Count)
                columnData.Add(null);

            columnData[column] = data;
        }

        public BinaryColumnData GetBinaryColumnData(int row, int column)
        {
            if (row < 0 || row >= this.RowCount)
                throw new ArgumentOutOfRangeException("row");
            if (column < 0 || column >= this.ColumnCount)
                throw new ArgumentOutOfRangeException("column");

            // A row never written, an entry that is not a list, or a row list that is too short
            // all read as null instead of throwing, matching the padding nulls that
            // SetBinaryColumnData leaves.
            if (row >= this.BinaryColumnDataArray.Count || !(this.BinaryColumnDataArray[row] is ArrayList) || column >= (this.BinaryColumnDataArray[row] as ArrayList).Count)
                return null;

            ArrayList columnData = this.BinaryColumnDataArray[row] as ArrayList;
            return columnData[column] as BinaryColumnData;
        }

        /// <summary>
        /// Creates a new DataTable of the same type as this instance.
        /// </summary>
        /// <returns>Returns a BinaryRecordDataTable instance</returns>
        protected override DataTable CreateInstance()
        {
            return new BinaryRecordDataTable();
        }

        #endregion

        #region Public Nested Classes

        /// <summary>
        /// Carries the column position alongside the action and column from
        /// CollectionChangeEventArgs, because the column alone does not say where it was or will
        /// be.
        /// </summary>
        public class ColumnSchemaChangingEventArgs : CollectionChangeEventArgs
        {
            private int _columnIndex;

            public ColumnSchemaChangingEventArgs(CollectionChangeAction action, DataColumn column, int columnIndex)
                : base(action, column)
            {
                this._columnIndex = columnIndex;
            }

            public int ColumnIndex
            {
                get { return this._columnIndex; }
            }
        }

        #endregion

        #region Public Events

        // Handler for the ColumnSchemaChanging event
        public delegate void ColumnSchemaChangingEventHandler(object sender, ColumnSchemaChangingEventArgs e);

        // Occurs when the schema of a column is changing
        public event ColumnSchemaChangingEventHandler ColumnSchemaChanging;

        #endregion

        // Array[DataRow][BinaryColumnData]
        private ArrayList _binaryColumnDataArray = new ArrayList();
    }
}
