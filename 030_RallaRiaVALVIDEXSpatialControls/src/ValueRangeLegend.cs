using System;
using System.Collections;
using System.Diagnostics;
using System.Drawing;

using RallaRia.RepresentationSystem;
using RallaRia.UnitSystem;

namespace RallaRia.VALVIDEX.SpatialControls
{
	/// <summary>
	/// A class for value range legends.
	/// </summary>
	public class ValueRangeLegend : ILegend, IInternalLegend
    {

		/// <summary>
		/// Legend values are stored in this unit; GetBrush, GetColor and GetPen convert incoming
		/// numbers to it before looking up an entry.
		/// </summary>
		UnitOfMeasure _sourceUnitOfMeasure;
		Representation _representation;
		/// <summary>
		/// Kept sorted after every add, because the lookups below binary-search it and Minimum and
		/// Maximum read its first and last entries.
		/// </summary>
		ArrayList _entries = new ArrayList();

		/// <summary>
		/// Key into UnitSystemManager's unit systems. It chooses the unit used for legend row
		/// labels.
		/// </summary>
		string _umsPreference = "";

        #region constructors

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="representation"></param>
		/// <param name="sourceUnitOfMeasure"></param>
		public ValueRangeLegend(Representation representation, UnitOfMeasure sourceUnitOfMeasure)
		{
            if (sourceUnitOfMeasure == null)
            {
                throw new ArgumentNullException("sourceUnitOfMeasure");
            }
			_representation = representation;
			_sourceUnitOfMeasure = sourceUnitOfMeasure;
		}

        #endregion

        #region properties

		/// <summary>
		/// Property Representation
		/// </summary>
		public Representation Representation
		{
			get { return _representation; }
			set { _representation = value; }
		}

		/// <summary>
		/// SourceUnitOfMeasure
		/// </summary>
		public UnitOfMeasure SourceUnitOfMeasure
		{
			get { return _sourceUnitOfMeasure; }
			set { _sourceUnitOfMeasure = value; }
		}

		public string UMSPreference
		{
			get { return _umsPreference; }
			set { _umsPreference = value; }
		}

        #endregion

        #region public methods

		/// <summary>
		/// Gets the Brush for the given displayValue.
		/// </summary>
		/// <param name="displayValue"></param>
		/// <returns></returns>
		public Brush GetBrush(IValueType displayValue)
		{
			Brush brush = null;
			if(displayValue is INumber) 
			{
				INumber displayNumber = displayValue as INumber;
                // A value of a different unit type cannot be converted, so it is looked up in its
                // own unit. Otherwise it is converted into the legend's unit first.
                if (displayNumber.SourceUnitOfMeasure.UnitType != _sourceUnitOfMeasure.UnitType)
                {
                    displayNumber.TargetUnitOfMeasure = displayNumber.SourceUnitOfMeasure;
                }
                else
                {
                    displayNumber.TargetUnitOfMeasure = _sourceUnitOfMeasure;
                }
				double displayPOD = displayNumber.TargetValue;

				// The double is passed as the search value, so each entry's CompareTo(double)
				// decides the match. A value inside an entry's low to high range, bounds included,
				// counts as found.
				int index = _entries.BinarySearch(0, _entries.Count, displayPOD, Comparer.Default);
				// A negative index means no range holds the value, and the method then returns
				// null.
				if( index >= 0 )
				{
					ValueRangeLegendEntry entry = _entries[index] as ValueRangeLegendEntry;
					brush = entry.GetBrush(displayPOD);
				}
			}
			return brush;
		}

		/// <summary>
		/// Gets the color for the given displayValue
		/// </summary>
		/// <param name="displayValue"></param>
		/// <returns></returns>
		public Color GetColor(IValueType displayValue)
		{
			Color color = Color.Empty;
			if(displayValue is INumber) 
			{
				INumber displayNumber = displayValue as INumber;
                if (displayNumber.SourceUnitOfMeasure.UnitType != _sourceUnitOfMeasure.UnitType)
                {
                    displayNumber.TargetUnitOfMeasure = displayNumber.SourceUnitOfMeasure;
                }
                else
                {
                    displayNumber.TargetUnitOfMeasure = _sourceUnitOfMeasure;
                }
				double displayPOD = displayNumber.TargetValue;

				int index = _entries.BinarySearch(0, _entries.Count, displayPOD, Comparer.Default);
				// Values outside every range give Color.Empty.
				if( index >= 0 )
				{
					ValueRangeLegendEntry entry = _entries[index] as ValueRangeLegendEntry;
					color = entry.Color;
				}
			}
			return color;
		}

		/// <summary>
		/// Gets the Pen for the give displayValue.
		/// </summary>
		/// <param name="displayValue"></param>
		/// <returns></returns>
		public Pen GetPen(IValueType displayValue)
		{
			Pen pen = null;
			if(displayValue is INumber) 
			{
				INumber displayNumber = displayValue as INumber;
                if (displayNumber.SourceUnitOfMeasure.UnitType != _sourceUnitOfMeasure.UnitType)
                {
                    displayNumber.TargetUnitOfMeasure = displayNumber.SourceUnitOfMeasure;
                }
                else
                {
                    displayNumber.TargetUnitOfMeasure = _sourceUnitOfMeasure;
                }
                double displayPOD = displayNumber.TargetValue;

				int index = _entries.BinarySearch(0, _entries.Count, displayPOD, Comparer.Default);
				if( index >= 0 )
				{
					ValueRangeLegendEntry entry = _entries[index] as ValueRangeLegendEntry;
					pen = entry.GetPen(displayPOD);
				}
			}
			return pen;
		}

		/// <summary>
		/// Adds an entry to the legend.
		/// </summary>
		/// <param name="lowValue"></param>
		/// <param name="highValue"></param>
		/// <param name="color"></param>
		public void AddLegendEntry(INumber lowValue, INumber highValue, Color color)
		{
			// Sets the target unit on the caller's numbers, so the bounds are stored in the
			// legend's unit.
			lowValue.TargetUnitOfMeasure = _sourceUnitOfMeasure;
			highValue.TargetUnitOfMeasure = _sourceUnitOfMeasure;

			ValueRangeLegendEntry entry = new ValueRangeLegendEntry(lowValue.TargetValue, highValue.TargetValue, color);
			_entries.Add(entry);
			// Re-sorting after each add keeps the order that BinarySearch needs.
			_entries.Sort();
		}

		/// <summary>
		/// Adds an entry to the legend
		/// </summary>
		/// <param name="lowValue"></param>
		/// <param name="highValue"></param>
		/// <param name="color"></param>
		public void AddLegendEntry(double lowValue, double highValue, Color color)
		{
			// These bounds are taken as already in the legend's unit.
			ValueRangeLegendEntry entry = new ValueRangeLegendEntry(lowValue, highValue, color);
			_entries.Add(entry);
			_entries.Sort();
		}

		[Conditional("DEBUG_DUMP")]
		public void DebugDump()
		{
			foreach(object obj in _entries)
			{
				ValueRangeLegendEntry entry = (ValueRangeLegendEntry) obj;
			}
		}

		public int Transparency
		{
			set
			{
				foreach(ValueRangeLegendEntry entry in _entries)
				{
					// Each entry drops its cached brush and pen, so the next lookup draws in the
					// new alpha.
					entry.Transparency = value;
				}
			}
		}


		/// <summary>
		/// This method will readjust the spacing between entries in the legend so that
		/// they evenly cover the range from the given min to the given max value.
		/// </summary>
		/// <param name="min"></param>
		/// <param name="max"></param>
		public void ReadjustToMinMax(double min, double max)
		{
			int count = _entries.Count;
			// An empty legend divides by zero here, but the loop below then runs no times.
			// Example: min 0, max 100 and 4 entries give 0-25, 25-50, 50-75 and 75-100.
			double interval = (max - min)/count;
			
			int i = 0;
			// Entries are reassigned in their current sorted order. Shared bounds put the two ends
			// of each boundary in adjacent ranges.
			foreach(ValueRangeLegendEntry entry in _entries)
			{
				entry.LowValue = min + (i * interval);
				entry.HighValue = min + ((i + 1) * interval);
				i++;
			}
		}

		/// <summary>
		/// Gets a list of view infos that describe each entry in the legend.
		/// </summary>
		/// <returns></returns>
		public IList GetLegendViewInfo() {			
			IList info = new ArrayList();
			bool needToAdjustPrecision = true;
			// Rows are produced only when the representation and the source unit share a unit
			// type. Otherwise the list comes back empty.
			if( ((VariableRepresentation)_representation).UnitType == _sourceUnitOfMeasure.UnitType ) {
				VariableNumber tempMin = new VariableNumber((VariableRepresentation)_representation, new BaseNumber(0, _sourceUnitOfMeasure));
				UnitOfMeasureSystem ums = UnitSystemManager.Instance.UnitOfMeasureSystems[_umsPreference];
				VariableNumber tempMax = new VariableNumber((VariableRepresentation)_representation, new BaseNumber(0, _sourceUnitOfMeasure));
				foreach(ValueRangeLegendEntry entry in _entries) {
					// Set the source value to the low value.
					tempMin.SetSource(_sourceUnitOfMeasure, entry.LowValue);
					// Converts the low value into the preferred unit system; the high value then
					// uses that same target unit so both ends of a row match.
					tempMin.SetTarget(ums);

					// Set the source value to the high value;
					tempMax.SetSource(_sourceUnitOfMeasure, entry.HighValue);
					tempMax.TargetUnitOfMeasure = tempMin.TargetUnitOfMeasure;

					// If the value is low, adjust precision for greater accuracy
					if(  needToAdjustPrecision && tempMax.TargetValue * 1000.0 < 10) {
						tempMin.DecimalDigits = 9;
						tempMin.FractionalDigits = 4;
						tempMax.DecimalDigits = 9;
						tempMax.FractionalDigits = 4;
						needToAdjustPrecision = false;
					}
						
					
					info.Add(new LegendItemViewInfo(entry.Color, string.Format("{0} - {1} ({2})", tempMin.ToString(false, false), tempMax.ToString(false, false), tempMin.TargetUnitOfMeasure.Label)));
				}
			}
			return info;
		}


		/// <summary>
		/// The minimum value that the legend covers.
		/// </summary>
		public VariableNumber Minimum
		{
			get
			{
				if(_entries.Count > 0)
				{
					ValueRangeLegendEntry first = _entries[0] as ValueRangeLegendEntry;
					// Rebuilt on each call from the lowest sorted entry, in the source unit.
					// Returns null when the legend has no entries.
					return new VariableNumber((VariableRepresentation)this.Representation, new BaseNumber(first.LowValue, this.SourceUnitOfMeasure));
				}
				else
					return null;
			}
		}

		/// <summary>
		/// The maximum value that the legend covers.
		/// </summary>
		public VariableNumber Maximum
		{
			get
			{
				if(_entries.Count > 0)
				{
					// The last sorted entry is taken as holding the highest value.
					ValueRangeLegendEntry last = _entries[_entries.Count-1] as ValueRangeLegendEntry;
					return new VariableNumber((VariableRepresentation)this.Representation, new BaseNumber(last.HighValue, this.SourceUnitOfMeasure));
				}
				else
					return null;
			}
		}

		/// <summary>
		/// Releases any resources consumed by this legend.
		/// </summary>
		public void ReleaseResources()
		{
			// Disposes each entry's cached GDI brush and pen. A later lookup creates them again.
			foreach(ValueRangeLegendEntry entry in _entries)
			{
				entry.ReleaseResources();
			}
		}

        #endregion

        //======================================================================
        // ValueRangeLegendEntry
        //======================================================================
        #region ValueRangeLegendEntry class

		/// <summary>
		/// This class represents an entry inside a ValueRangeLegend.  
		/// </summary>
		public class ValueRangeLegendEntry : IComparable
		{
			double _lowValue;
			double _highValue;
			Color _color;

			Brush _cachedBrush;
			Pen _cachedPen;

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="lowValue"></param>
			/// <param name="highValue"></param>
			/// <param name="color"></param>
			public ValueRangeLegendEntry(double lowValue, double highValue, Color color)
			{
				_lowValue = lowValue;
				_highValue = highValue;
				_color = color;
			}

			public double LowValue
			{
				get { return _lowValue; }
				set { _lowValue = value; }
			}

			public double HighValue
			{
				get { return _highValue; }
				set { _highValue = value; }
			}

			public Color Color
			{
				get { return _color; }
				set { _color = value; }
			}


            #region public methods

			public override bool Equals(object obj)
			{
				ValueRangeLegendEntry entry = obj as ValueRangeLegendEntry;
                if (entry != null && _lowValue == entry._lowValue && _highValue == entry._highValue)
                {
                    return true;
                }
                return false;
			}

			public override int GetHashCode()
			{
				// Equal entries get equal codes. Small products truncate to 0, so many ranges
				// share a code.
				return (int)(_lowValue * _highValue / int.MaxValue);
			}

			public int CompareTo(object obj)
			{
				if(obj is ValueRangeLegendEntry)
				{
					ValueRangeLegendEntry entry = (ValueRangeLegendEntry) obj;
					// Orders entries mainly by low value. Identical low and high values count as
					// equal.
					if ( _lowValue == entry._lowValue && _highValue == entry._highValue )
					{
						return 0;
					}
					else if ( entry._lowValue < _lowValue )
					{
						return 1;
					}
					else if( entry._highValue > _highValue )
					{
						return -1;
					}
					else 
						return -1;
				}
				else if(obj is double)
				{
					double val = (double) obj;
					// Against a double, CompareTo returns 0 for any value within the range
					// including both bounds, which is what the binary search relies on.
					if ( val < _lowValue )
					{
						return 1;
					}
					else if( val > _highValue )
					{
						return -1;
					}
					else
						return 0;
				}
				else
					return -1;		
			}

			/// <summary>
			/// Gets a brush for the given displayValue.
			/// </summary>
			/// <param name="displayValue"></param>
			/// <returns></returns>
			public Brush GetBrush(double displayValue) 
			{
                // Created lazily and reused. The displayValue argument does not affect which brush
                // is returned.
                if (_cachedBrush == null)
                {
                    _cachedBrush = new SolidBrush(_color);
                }
				return _cachedBrush;
			}

			/// <summary>
			/// Gets a pen for the given displayValue.
			/// </summary>
			/// <param name="displayValue"></param>
			/// <returns></returns>
			public Pen GetPen(double displayValue)
			{
                if (_cachedPen == null)
                {
                    _cachedPen = new Pen(_color);
                }
				return _cachedPen;
			}

			[Conditional("DEBUG_DUMP")]
			public void DebugDump()
			{
				Debug.WriteLine("ValueRangeLegendEntry");
			}

        
			public int Transparency
			{
				set
				{
					// Only alpha changes. The cached objects are cleared so they are rebuilt with
					// the new colour.
					Color = LegendUtils.FromArgb(value, Color.R, Color.G, Color.B);
					_cachedBrush = null;
					_cachedPen = null;
				}
			}

			/// <summary>
			/// Releases any resources consumed by this legend entry.
			/// </summary>
			public void ReleaseResources()
			{
                // Fields are nulled after disposal, so a second call does nothing and GetBrush and
                // GetPen build new objects.
                if (_cachedBrush != null)
                {
                    _cachedBrush.Dispose();
                }
                _cachedBrush = null;
                if (_cachedPen != null)
                {
                    _cachedPen.Dispose();
                }
                _cachedPen = null;
			}
			#endregion
		}
		#endregion

	}
}
