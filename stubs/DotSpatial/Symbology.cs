// Stands in for DotSpatial.Symbology 1.x (not served by a registry): the polygon symbolizer and the feature
// layer that 015 gives to the Map of Controls.cs, which paints with them.
using System.Drawing;
using DotSpatial.Data;

namespace DotSpatial.Symbology
{
    public interface IFeatureSymbolizer { }

    public class PolygonSymbolizer : IFeatureSymbolizer
    {
        public Color FillColor { get; private set; } = Color.LightBlue;
        public Color OutlineColor { get; private set; } = Color.Black;
        public double OutlineWidth { get; private set; } = 1;

        public void SetFillColor(Color color) { FillColor = color; }

        public void SetOutline(Color outlineColor, double width)
        {
            OutlineColor = outlineColor;
            OutlineWidth = width;
        }
    }

    public interface IFeatureLayer
    {
        IFeatureSet DataSet { get; }
        IFeatureSymbolizer Symbolizer { get; set; }
    }

    public class FeatureLayer : IFeatureLayer
    {
        public FeatureLayer(IFeatureSet dataSet) { DataSet = dataSet; Symbolizer = new PolygonSymbolizer(); }
        public IFeatureSet DataSet { get; }
        public IFeatureSymbolizer Symbolizer { get; set; }
    }
}
