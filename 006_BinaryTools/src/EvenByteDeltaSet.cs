/*
 * A typed DataSet with a column-definitions table and a binary-record table, in which each
 * definition row drives one column of the binary table. An added definition adds a column, a
 * changed one retypes and renames it, and a deleted one removes it. A ColumnType of "Delta" gives
 * a double column, and any other value gives a string column. Every way of building an instance
 * (default, deserialization, Clone, XML read) must set the cached table fields and then subscribe
 * to the definitions table's events, or the binary columns stop following the definitions.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace BinaryTools 
{
	[Serializable()]
	public class EvenByteDeltaSet : DataSet 
	{
		/// <summary>
		/// Cached reference that InitVars re-reads from Tables by name, so it may become null when
		/// the schema lacks that table.
		/// </summary>
		private ColumnDefinitionsTable _definitionsTable;
        private BinaryRecordDataTable _binaryDataTable;

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public ColumnDefinitionsTable ColumnDefinitions
		{
			get
			{
				return _definitionsTable;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Browsable(false)]
		public BinaryRecordDataTable BinaryData
		{
			get
			{
				return _binaryDataTable;
			}
		}

		public EvenByteDeltaSet() 
		{
			InitClass();
			// SchemaChanged refreshes the cached table fields whenever a table or relation is
			// removed.
			CollectionChangeEventHandler shemaChangedHandler1 = new CollectionChangeEventHandler(SchemaChanged);
			Tables.CollectionChanged += shemaChangedHandler1;
			Relations.CollectionChanged += shemaChangedHandler1;
            // Both the changed and the deleting events go to one handler, which branches on
            // e.Action.
            _definitionsTable.DefinitionsRowChanged += new ColumnDefinitionsTable.DefinitionsRowChangeEventHandler(DefinitionsTable_DefinitionsRowChanged);
            _definitionsTable.DefinitionsRowDeleting += new ColumnDefinitionsTable.DefinitionsRowChangeEventHandler(DefinitionsTable_DefinitionsRowChanged);
		}

		protected EvenByteDeltaSet(SerializationInfo info, StreamingContext context) 
		{
			// When the serialized data carries an XML schema string, the tables are rebuilt from
			// that schema instead of the default layout from InitClass.
			string strSchema = ((string)(info.GetValue("XmlSchema", typeof(string))));
			if ((strSchema != null)) 
			{
				DataSet ds = new DataSet();
				ds.ReadXmlSchema(new XmlTextReader(new StringReader(strSchema)));
				if ((ds.Tables["ColumnDefinitions"] != null)) 
				{
					// Typed wrappers are built from the schema tables first, so the Merge below
					// fills typed tables; MissingSchemaAction.Add adds any schema element they
					// lack.
					Tables.Add(new ColumnDefinitionsTable(ds.Tables["ColumnDefinitions"]));
				}
				if ((ds.Tables["BinaryRecord"] != null)) 
				{
					Tables.Add(new BinaryRecordDataTable(ds.Tables["BinaryRecord"]));
				}
				this.DataSetName = ds.DataSetName;
				this.Prefix = ds.Prefix;
				this.Namespace = ds.Namespace;
				this.Locale = ds.Locale;
				this.CaseSensitive = ds.CaseSensitive;
				this.EnforceConstraints = ds.EnforceConstraints;
				this.Merge(ds, false, System.Data.MissingSchemaAction.Add);
				this.InitVars();
			}
			else 
			{
			    InitClass();
			}
			// Row data is restored into whichever tables the branch above set up.
			this.GetSerializationData(info, context);
			CollectionChangeEventHandler schemaChangedHandler1 = new CollectionChangeEventHandler(SchemaChanged);
			Tables.CollectionChanged += schemaChangedHandler1;
			Relations.CollectionChanged += schemaChangedHandler1;
            _definitionsTable.DefinitionsRowChanged += new ColumnDefinitionsTable.DefinitionsRowChangeEventHandler(DefinitionsTable_DefinitionsRowChanged);
            _definitionsTable.DefinitionsRowDeleting += new ColumnDefinitionsTable.DefinitionsRowChangeEventHandler(DefinitionsTable_DefinitionsRowChanged);
		}

		public override DataSet Clone() 
		{
			// The clone needs its own cached fields and event hooks, or edits to its definitions
			// would not reach its binary table.
			EvenByteDeltaSet cln = ((EvenByteDeltaSet)(base.Clone()));
			cln.InitVars();
			cln.HookDefinitionsTable();
			return cln;
		}

		protected override bool ShouldSerializeTables() 
		{
			// The typed properties already describe the tables, so the Tables collection is not
			// serialized on its own.
			return false;
		}

		protected override bool ShouldSerializeRelations() 
		{
			return false;
		}

		protected override void ReadXmlSerializable(XmlReader reader) 
		{
			// Reset clears current tables so the read content replaces rather than adds to them.
			this.Reset();
			DataSet ds = new DataSet();
			ds.ReadXml(reader);
			if ((ds.Tables["ColumnDefinitions"] != null)) 
			{
				Tables.Add(new ColumnDefinitionsTable(ds.Tables["ColumnDefinitions"]));
			}
			if ((ds.Tables["BinaryRecord"] != null)) 
			{
				Tables.Add(new BinaryRecordDataTable(ds.Tables["BinaryRecord"]));
			}
			this.DataSetName = ds.DataSetName;
			this.Prefix = ds.Prefix;
			this.Namespace = ds.Namespace;
			this.Locale = ds.Locale;
			this.CaseSensitive = ds.CaseSensitive;
			this.EnforceConstraints = ds.EnforceConstraints;
			this.Merge(ds, false, System.Data.MissingSchemaAction.Add);
			this.InitVars();
			// The newly read definitions table has no handlers yet, so column syncing is hooked
			// here.
			this.HookDefinitionsTable();
		}

		private void HookDefinitionsTable()
		{
			if ((_definitionsTable != null))
			{
				_definitionsTable.DefinitionsRowChanged += new ColumnDefinitionsTable.DefinitionsRowChangeEventHandler(DefinitionsTable_DefinitionsRowChanged);
				_definitionsTable.DefinitionsRowDeleting += new ColumnDefinitionsTable.DefinitionsRowChangeEventHandler(DefinitionsTable_DefinitionsRowChanged);
			}
		}

		protected override XmlSchema GetSchemaSerializable() 
		{
			MemoryStream stream = new MemoryStream();
			WriteXmlSchema(new XmlTextWriter(stream, null));
			// The stream must be rewound after writing, or XmlSchema.Read would start at the end
			// and find nothing.
			stream.Position = 0;
			return XmlSchema.Read(new XmlTextReader(stream), null);
		}

		private void InitVars() 
		{
			// The cast yields null when no table of that name exists, which the null check below
			// handles.
			_definitionsTable = ((ColumnDefinitionsTable)(Tables["ColumnDefinitions"]));
			if ((_definitionsTable != null)) 
			{
				_definitionsTable.InitVars();
			}
			_binaryDataTable = ((BinaryRecordDataTable)(Tables["BinaryRecord"]));
		}

		private void InitClass() 
		{
			DataSetName = "EvenByteDelta";
			Prefix = "";
			Namespace = "";
			// Locale is fixed to en-US rather than taken from the current culture.
			Locale = new System.Globalization.CultureInfo("en-US");
			CaseSensitive = false;
			EnforceConstraints = true;
			_definitionsTable = new ColumnDefinitionsTable();
			Tables.Add(_definitionsTable);
			_binaryDataTable = new BinaryRecordDataTable();
			Tables.Add(_binaryDataTable);
		}

		private void SchemaChanged(object sender, CollectionChangeEventArgs e) 
		{
			// Only removals refresh the cached fields; additions leave them as they are.
			if ((e.Action == System.ComponentModel.CollectionChangeAction.Remove)) 
			{
				InitVars();
			}
		}

        private void DefinitionsTable_DefinitionsRowChanged(object sender, DefinitionsRowChangeEvent e)
        {            
            if (e.Action == DataRowAction.Add)
            {                              
                // The new column is named after the definition's ID.
                _binaryDataTable.AddBinaryColumn(e.Row.ID, (e.Row.ColumnType == "Delta" ? typeof(double) : typeof(string)));
            }
            else if(e.Action == DataRowAction.Delete)
            {
                // On the deleting event the row is not yet marked Deleted, so it still counts in
                // the index search.
                _binaryDataTable.RemoveBinaryColumn(GetBinaryColumnIndex(e.Row));
            }
            else if (e.Action == DataRowAction.Change)
            {
                // Find existing binary column to update.
                int index = GetBinaryColumnIndex(e.Row);

                // If no column exists, then just add a new one.
                if (index < 0)
                {
                    // A change with no matching column, for example after an ID edit, falls back
                    // to adding one.
                    _binaryDataTable.AddBinaryColumn(e.Row.ID, (e.Row.ColumnType == "Delta" ? typeof(double) : typeof(string)));
                }
                else
                {
                    // The type is set before the name, and both use the index found by the row's
                    // current ID.
                    _binaryDataTable.SetBinaryColumnType(index, (e.Row.ColumnType == "Delta" ? typeof(double) : typeof(string)));
                    _binaryDataTable.SetBinaryColumnName(index, e.Row.ID);
                }
            }
        }

        /// <summary>
        /// The definition row's position in ColumnDefinitions, not counting deleted rows whose
        /// columns are already gone, serves as the binary column index, matched by ID; -1 when no
        /// row has that ID.
        /// </summary>
        private int GetBinaryColumnIndex(DefinitionsRow row)
        {
            // Deleted rows before the match shift the index down, because their columns were
            // already removed. With rows A, B (deleted) and C, C gives x = 2 and deleted = 1, so
            // index 1.
            int deleted = 0;
            for(int x = 0; x < _definitionsTable.RowCount; x++)
            {
                if (_definitionsTable[x].RowState == DataRowState.Deleted)
                {
                    deleted++;
                }
                else if (_definitionsTable[x].ID == row.ID)
                {
                    return x - deleted;
                }
            }

            // The -1 result sends the Change branch to add a new column.
            return -1;
        }
	}
}
