/*
 * Defines a DataTable whose rows describe columns through six fields: ID, an InfrequentlyChanges
 * flag, ColumnType, MaxDelta, Precision and Choices. The default constructor builds this schema in
 * InitClass and keeps a reference to each DataColumn, which DefinitionsRow reads through the
 * internal properties. Clone looks those references up again by name through InitVars.
 * NewRowFromBuilder makes every row a DefinitionsRow. The OnRow overrides forward DataTable's row
 * events as the typed DefinitionsRowChanged, Changing, Deleted and Deleting events.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Runtime.CompilerServices;

namespace BinaryTools
{
	public class ColumnDefinitionsTable : DataTable, IEnumerable
	{
		public delegate void DefinitionsRowChangeEventHandler(object sender, DefinitionsRowChangeEvent e);

		private DataColumn _IDColumn;

		private DataColumn _infrequentlyChangesColumn;

		private DataColumn _columnTypeColumn;

		private DataColumn _maxDeltaColumn;

		private DataColumn _precisionColumn;

		private DataColumn _choicesColumn;

		/// <summary>
		/// These four delegates back the events below; the add and remove accessors combine
		/// handlers into them under a lock, and the OnRow overrides invoke them.
		/// </summary>
		private DefinitionsRowChangeEventHandler DefinitionsRowChangedEvent;

		private DefinitionsRowChangeEventHandler DefinitionsRowChangingEvent;

		private DefinitionsRowChangeEventHandler DefinitionsRowDeletedEvent;

		private DefinitionsRowChangeEventHandler DefinitionsRowDeletingEvent;

		[Browsable(false)]
		public int RowCount => base.Rows.Count;

		/// <summary>
		/// The cast holds because NewRowFromBuilder creates every row of this table as a
		/// DefinitionsRow.
		/// </summary>
		public DefinitionsRow this[int index] => (DefinitionsRow)base.Rows[index];

		internal DataColumn IDColumn => _IDColumn;

		internal DataColumn InfrequentlyChangesColumn => _infrequentlyChangesColumn;

		internal DataColumn MaxDeltaColumn => _maxDeltaColumn;

		internal DataColumn PrecisionColumn => _precisionColumn;

		internal DataColumn ChoicesColumn => _choicesColumn;

		internal DataColumn ColumnTypeColumn => _columnTypeColumn;

		public event DefinitionsRowChangeEventHandler DefinitionsRowChanged
		{
			// Synchronized locks on the table instance, so two concurrent subscribers cannot lose
			// each other's handler in the read-combine-write step.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				DefinitionsRowChangedEvent = (DefinitionsRowChangeEventHandler)Delegate.Combine(DefinitionsRowChangedEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				DefinitionsRowChangedEvent = (DefinitionsRowChangeEventHandler)Delegate.Remove(DefinitionsRowChangedEvent, value);
			}
		}

		public event DefinitionsRowChangeEventHandler DefinitionsRowChanging
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				DefinitionsRowChangingEvent = (DefinitionsRowChangeEventHandler)Delegate.Combine(DefinitionsRowChangingEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				DefinitionsRowChangingEvent = (DefinitionsRowChangeEventHandler)Delegate.Remove(DefinitionsRowChangingEvent, value);
			}
		}

		public event DefinitionsRowChangeEventHandler DefinitionsRowDeleted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				DefinitionsRowDeletedEvent = (DefinitionsRowChangeEventHandler)Delegate.Combine(DefinitionsRowDeletedEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				DefinitionsRowDeletedEvent = (DefinitionsRowChangeEventHandler)Delegate.Remove(DefinitionsRowDeletedEvent, value);
			}
		}

		public event DefinitionsRowChangeEventHandler DefinitionsRowDeleting
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				DefinitionsRowDeletingEvent = (DefinitionsRowChangeEventHandler)Delegate.Combine(DefinitionsRowDeletingEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				DefinitionsRowDeletingEvent = (DefinitionsRowChangeEventHandler)Delegate.Remove(DefinitionsRowDeletingEvent, value);
			}
		}

		public ColumnDefinitionsTable()
			: base("ColumnDefinitions")
		{
			InitClass();
		}

		/// <summary>
		/// Copies table-level settings only. CaseSensitive, Locale and Namespace are taken only
		/// where the source differs from its DataSet, so table must belong to a DataSet. InitClass
		/// does not run here, so the table starts with no columns.
		/// </summary>
		public ColumnDefinitionsTable(DataTable table)
			: base(table.TableName)
		{
			if (table.CaseSensitive != table.DataSet.CaseSensitive)
			{
				base.CaseSensitive = table.CaseSensitive;
			}
			if (table.Locale.ToString() != table.DataSet.Locale.ToString())
			{
				base.Locale = table.Locale;
			}
			if (table.Namespace != table.DataSet.Namespace)
			{
				base.Namespace = table.Namespace;
			}
			base.Prefix = table.Prefix;
			base.MinimumCapacity = table.MinimumCapacity;
			base.DisplayExpression = table.DisplayExpression;
		}

		public void AddDefinitionsRow(DefinitionsRow row)
		{
			base.Rows.Add(row);
		}

		/// <summary>
		/// Values must follow the column order set in InitClass (ID, InfrequentlyChanges,
		/// ColumnType, MaxDelta, Precision, Choices), which differs from the field order. Rows.Add
		/// then raises the typed Changing and Changed events with action Add.
		/// </summary>
		public DefinitionsRow AddDefinitionsRow(string ID, bool infrequentlyChanges, string columnType, double maxDelta, double precision, string choiceList)
		{
			DefinitionsRow definitionsRow = NewDefinitionsRow();
			definitionsRow.ItemArray = new object[6] { ID, infrequentlyChanges, columnType, maxDelta, precision, choiceList };
			base.Rows.Add(definitionsRow);
			return definitionsRow;
		}

		public IEnumerator GetEnumerator()
		{
			return base.Rows.GetEnumerator();
		}

		public override DataTable Clone()
		{
			// base.Clone builds the copy through CreateInstance and copies this table's schema;
			// the column fields are then looked up by name so they point at the columns the clone
			// actually holds.
			ColumnDefinitionsTable columnDefinitionsTable = (ColumnDefinitionsTable)base.Clone();
			columnDefinitionsTable.InitVars();
			return columnDefinitionsTable;
		}

		public DefinitionsRow NewDefinitionsRow()
		{
			return (DefinitionsRow)NewRow();
		}

		public void RemoveDefinitionsRow(DefinitionsRow row)
		{
			base.Rows.Remove(row);
		}

		public bool FindRow(string id)
		{
			// A linear scan; deleted rows are skipped because reading their current values throws
			// DeletedRowInaccessibleException.
			foreach (DefinitionsRow row in base.Rows)
			{
				// IDs match by exact, case-sensitive string equality, so "A1" does not find "a1".
				if (row.RowState != DataRowState.Deleted && row["ID"].ToString() == id)
				{
					return true;
				}
			}
			return false;
		}

		protected override DataTable CreateInstance()
		{
			return new ColumnDefinitionsTable();
		}

		protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
		{
			// Every NewRow call on this table comes through here, which is what makes the
			// DefinitionsRow casts elsewhere hold.
			return new DefinitionsRow(builder);
		}

		protected override Type GetRowType()
		{
			return typeof(DefinitionsRow);
		}

		protected override void OnRowChanged(DataRowChangeEventArgs e)
		{
			// Base handlers run first, then typed subscribers receive the same row and action; the
			// three overrides below keep the same order.
			base.OnRowChanged(e);
			if (DefinitionsRowChangedEvent != null)
			{
				DefinitionsRowChangedEvent(this, new DefinitionsRowChangeEvent((DefinitionsRow)e.Row, e.Action));
			}
		}

		protected override void OnRowChanging(DataRowChangeEventArgs e)
		{
			base.OnRowChanging(e);
			if (DefinitionsRowChangingEvent != null)
			{
				DefinitionsRowChangingEvent(this, new DefinitionsRowChangeEvent((DefinitionsRow)e.Row, e.Action));
			}
		}

		protected override void OnRowDeleted(DataRowChangeEventArgs e)
		{
			base.OnRowDeleted(e);
			if (DefinitionsRowDeletedEvent != null)
			{
				DefinitionsRowDeletedEvent(this, new DefinitionsRowChangeEvent((DefinitionsRow)e.Row, e.Action));
			}
		}

		protected override void OnRowDeleting(DataRowChangeEventArgs e)
		{
			base.OnRowDeleting(e);
			if (DefinitionsRowDeletingEvent != null)
			{
				DefinitionsRowDeletingEvent(this, new DefinitionsRowChangeEvent((DefinitionsRow)e.Row, e.Action));
			}
		}

		/// <summary>
		/// Needed whenever the collection's columns are not the ones InitClass created, as after
		/// Clone; a name that is missing leaves its field null.
		/// </summary>
		internal void InitVars()
		{
			_IDColumn = base.Columns["ID"];
			_infrequentlyChangesColumn = base.Columns["InfrequentlyChanges"];
			_maxDeltaColumn = base.Columns["MaxDelta"];
			_precisionColumn = base.Columns["Precision"];
			_choicesColumn = base.Columns["Choices"];
			_columnTypeColumn = base.Columns["ColumnType"];
		}

		private void InitClass()
		{
			// MappingType.Attribute writes each value as an XML attribute of the row element, and
			// the empty Namespace set below leaves those attributes unqualified.
			_IDColumn = new DataColumn("ID", typeof(string), null, MappingType.Attribute);
			base.Columns.Add(_IDColumn);
			_infrequentlyChangesColumn = new DataColumn("InfrequentlyChanges", typeof(bool), null, MappingType.Attribute);
			base.Columns.Add(_infrequentlyChangesColumn);
			_columnTypeColumn = new DataColumn("ColumnType", typeof(string), null, MappingType.Attribute);
			base.Columns.Add(_columnTypeColumn);
			_maxDeltaColumn = new DataColumn("MaxDelta", typeof(double), null, MappingType.Attribute);
			base.Columns.Add(_maxDeltaColumn);
			_precisionColumn = new DataColumn("Precision", typeof(double), null, MappingType.Attribute);
			base.Columns.Add(_precisionColumn);
			_choicesColumn = new DataColumn("Choices", typeof(string), null, MappingType.Attribute);
			base.Columns.Add(_choicesColumn);
			// ID has no default and rejects null, so a row needs an ID before it is added.
			// InfrequentlyChanges and ColumnType also reject null but default to false and
			// "Delta".
			_IDColumn.AllowDBNull = false;
			_IDColumn.Namespace = "";
			_infrequentlyChangesColumn.AllowDBNull = false;
			_infrequentlyChangesColumn.DefaultValue = false;
			_infrequentlyChangesColumn.Namespace = "";
			// MaxDelta, Precision and Choices accept DBNull, which DefinitionsRow reads back as 0
			// or an empty string.
			_maxDeltaColumn.AllowDBNull = true;
			_maxDeltaColumn.Namespace = "";
			_precisionColumn.AllowDBNull = true;
			_precisionColumn.Namespace = "";
			_choicesColumn.AllowDBNull = true;
			_choicesColumn.Namespace = "";
			_columnTypeColumn.AllowDBNull = false;
			_columnTypeColumn.DefaultValue = "Delta";
			_columnTypeColumn.Namespace = "";
		}
	}
}
