/*
 * Gives typed access to a ColumnDefinitionsTable row, and carries a row with its action in that
 * table's typed change events. Each property reads and writes through the DataColumn references
 * the table exposes, so those references must be set before any property is used.
 */
using System;
using System.Data;

namespace BinaryTools
{
    public class DefinitionsRow: DataRow
    {
        #region Private Fields

        private ColumnDefinitionsTable definitionsTable;

        #endregion

        #region Public Constructors

        public DefinitionsRow(DataRowBuilder rb)
            : base(rb)
        {
            // Rows are built only through ColumnDefinitionsTable.NewRowFromBuilder, so this cast
            // holds; the table is cached for the column lookups below.
            this.definitionsTable = (ColumnDefinitionsTable)this.Table;
        }

        #endregion

        #region Public Properties

        public string ID
        {
            get
            {
                // This is a direct cast, so a row whose ID is still DBNull, such as a fresh
                // NewDefinitionsRow, throws InvalidCastException here.
                return ((string)(this[this.definitionsTable.IDColumn]));
            }
            set
            {
                this[this.definitionsTable.IDColumn] = value;
            }
        }

        public bool InfrequentlyChanges
        {
            get
            {
                return ((bool)(this[this.definitionsTable.InfrequentlyChangesColumn]));
            }
            set
            {
                this[this.definitionsTable.InfrequentlyChangesColumn] = value;
            }
        }

        public double MaxDelta
        {
            get
            {
                // DBNull reads as 0, so this property cannot tell a null MaxDelta from a stored 0;
                // IsNull on the column can.
                if (this.IsNull(this.definitionsTable.MaxDeltaColumn))
                {
                    return 0;
                }
                else
                {
                    return ((double)(this[this.definitionsTable.MaxDeltaColumn]));
                }
            }
            set
            {
                this[this.definitionsTable.MaxDeltaColumn] = value;
            }
        }

        public double Precision
        {
            get
            {
                // Same null handling as MaxDelta: DBNull reads as 0.
                if (this.IsNull(this.definitionsTable.PrecisionColumn))
                {
                    return 0;
                }
                else
                {
                    return ((double)(this[this.definitionsTable.PrecisionColumn]));
                }
            }
            set
            {
                this[this.definitionsTable.PrecisionColumn] = value;
            }
        }

        public string Choices
        {
            get
            {
                // DBNull reads as an empty string, not null.
                if (this.IsNull(this.definitionsTable.ChoicesColumn))
                {
                    return string.Empty;
                }
                else
                {
                    return ((string)(this[this.definitionsTable.ChoicesColumn]));
                }
            }
            set
            {
                this[this.definitionsTable.ChoicesColumn] = value;
            }
        }

        public string ColumnType
        {
            get
            {
                // A row from NewDefinitionsRow starts with "Delta" here, since that is the
                // column's default.
                return ((string)(this[this.definitionsTable.ColumnTypeColumn]));
            }
            set
            {
                this[this.definitionsTable.ColumnTypeColumn] = value;
            }
        }

        #endregion
    }

    public class DefinitionsRowChangeEvent : EventArgs
    {
        #region Public Constructors

        /// <summary>
        /// Both values are stored as given and are read-only afterwards; a row added through
        /// AddDefinitionsRow, for example, arrives with action Add.
        /// </summary>
        public DefinitionsRowChangeEvent(DefinitionsRow row, DataRowAction action)
        {
            this._eventRow = row;
            this._eventAction = action;
        }

        #endregion

        #region Public Properties
        public DefinitionsRow Row
        {
            get
            {
                return this._eventRow;
            }
        }

        public DataRowAction Action
        {
            get
            {
                return this._eventAction;
            }
        }

        #endregion

        #region Private Fields

        private DefinitionsRow _eventRow;

        private DataRowAction _eventAction;

        #endregion
    }
}
