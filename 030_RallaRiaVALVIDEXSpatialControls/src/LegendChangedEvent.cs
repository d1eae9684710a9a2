using System;

namespace RallaRia.VALVIDEX.SpatialControls
{
	/// <summary>
	/// Represents the method that handles a change of a legend.
	/// </summary>
	public delegate void LegendChangedEventHandler(object sender, System.EventArgs e);
}
