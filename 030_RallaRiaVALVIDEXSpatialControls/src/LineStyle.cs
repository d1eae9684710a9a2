/*
 * Draws lines and parts with a pen taken from one color style, which this class owns and frees in
 * ReleaseResources. Render maps each point of a part from world to screen coordinates through
 * MapTransform and passes the resulting array to the polyline overload.
 */
using System;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using RallaRia.VALVIDEX.SpatialControls;
using System.Drawing;
namespace RallaRia.VALVIDEX.SpatialControls
{
    public class LineStyle: ILineStyle
    {
        /// <summary>
        /// Never null after construction, because the constructor fills it and the setter rejects
        /// null, so the render and release methods use it without checks.
        /// </summary>
        private IColorStyle _colorStyle;
        public LineStyle()
        {
            InitColorStyle();
        }
        public IColorStyle ColorStyle
        {
            get
            {
                return _colorStyle;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("ColorStyle", "cannot be null!");
                }
                _colorStyle = value;
            }
        }
        /// <summary>
        /// Called from the base constructor, so an override runs before the body of a derived
        /// class's constructor.
        /// </summary>
        protected virtual void InitColorStyle()
        {
            _colorStyle = new BaseColorStyle();
        }
        #region IStyle Members

        public void ReleaseResources()
        {
            _colorStyle.ReleaseResources();
        }

        #endregion

        #region ILineStyle Members

        public void RenderLine(Graphics g, int x1, int y1, int x2, int y2)
        {
            // An empty color means nothing is drawn, and no pen is requested from the color style.
            if (Color.Empty != _colorStyle.Color)
            {
                g.DrawLine(_colorStyle.GetPen(), x1, y1, x2, y2);
            }
        }
        public void RenderLine(Graphics g, Point[] points)
        {
            if (Color.Empty != _colorStyle.Color)
            {
                g.DrawLines(_colorStyle.GetPen(), points);
            }
        }
        public void Render(Graphics g, MapTransform mapTransform, IPart part)
        {
            // A part with fewer than two points draws nothing. The array is sized from part.Count, so the
            // cursor must yield exactly that many points.
            if (part.Count > 1)
            {
                Point[] points = new Point[part.Count];
                int count = 0;
                part.ResetPointCursor();
                while (part.MoveToNextPoint())
                {
                    points[count] = mapTransform.WorldToScreen(part.CurrentPoint);
                    ++count;
                }
                RenderLine(g, points);
            }
        }
        #endregion
    }
}
