/*
 * Supplies color, pen and brush for one spatial value by asking the legend for the value's current
 * ValueType on every call. Nothing is cached here, and both the legend and the value must be set
 * before any of these members is used.
 */
using System;
using System.Drawing;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.SpatialControls
{
	public class SpatialValueLegendColorStyle : IColorStyle
	{
		#region Fields (2) 

		private ILegend _legend;
		private ISpatialValueType _spatialValue;
		
		#endregion Fields 

		#region Constructors (1) 

		public SpatialValueLegendColorStyle(ILegend legend, ISpatialValueType spatialValue)
		{
			this._legend = legend;
			this._spatialValue = spatialValue;
		}
		#endregion Constructors 

		#region Properties (2) 

		public ILegend Legend
		{
			set
			{
				this._legend = value;
			}
			get
			{
				return this._legend;
			}
		}
		
		public Color Color
		{
			get
			{
				return this._legend.GetColor(this._spatialValue.ValueType);
			}
		}

		#endregion Properties 

		#region Methods (3) 

		// Public Methods (3) 

		public System.Drawing.Pen GetPen()
		{
			return this._legend.GetPen(this._spatialValue.ValueType);
		}
		
		public System.Drawing.Brush GetBrush()
		{
			return this._legend.GetBrush(this._spatialValue.ValueType);
		}

		/// <summary>
		/// Delegates to the legend; this class holds no drawing objects of its own.
		/// </summary>
		public void ReleaseResources()
		{
			this._legend.ReleaseResources();
		}
		#endregion Methods 


	}
}
