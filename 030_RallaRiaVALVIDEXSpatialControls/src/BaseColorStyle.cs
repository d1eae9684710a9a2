using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// Colour style of one fixed colour (black by default), with its pen and brush made once and kept.
    /// </summary>
    public class BaseColorStyle : IColorStyle
    {
        private Color _color;
        private Pen _pen;
        private Brush _brush;

        public BaseColorStyle() : this(Color.Black)
        {
        }

        public BaseColorStyle(Color color)
        {
            _color = color;
        }

        public Color Color
        {
            get { return _color; }
            set { ReleaseResources(); _color = value; }
        }

        public Pen GetPen()
        {
            if (_pen == null)
            {
                _pen = new Pen(_color);
            }
            return _pen;
        }

        public Brush GetBrush()
        {
            if (_brush == null)
            {
                _brush = new SolidBrush(_color);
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
