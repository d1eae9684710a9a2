using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// Colour style of one fixed colour (black), with its pen and brush made once and kept.
    /// </summary>
    public class BaseColorStyle : IColorStyle
    {
        private Pen _pen;
        private Brush _brush;

        public Color Color { get; } = Color.Black;

        public Pen GetPen()
        {
            if (_pen == null)
            {
                _pen = new Pen(Color);
            }
            return _pen;
        }

        public Brush GetBrush()
        {
            if (_brush == null)
            {
                _brush = new SolidBrush(Color);
            }
            return _brush;
        }

        public void ReleaseResources()
        {
            if (_pen != null) _pen.Dispose();
            if (_brush != null) _brush.Dispose();
            _pen = null;
            _brush = null;
        }
    }
}
