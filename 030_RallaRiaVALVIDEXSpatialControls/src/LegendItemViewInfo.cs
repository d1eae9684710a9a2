using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// One row of a legend as shown to the user: its colour and its text.
    /// </summary>
    public class LegendItemViewInfo
    {
        public LegendItemViewInfo(Color color, string text)
        {
            Color = color;
            Text = text;
        }

        public Color Color { get; }

        public string Text { get; }
    }
}
