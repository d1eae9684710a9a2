/*
 * Fills and outlines polygons using a brush from an interior color style and a pen from an
 * exterior color style; this class owns both styles and frees them in ReleaseResources. Render
 * converts each world point of a part to a screen point through MapTransform and passes the array
 * to RenderPolygon.
 */
using System;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using RallaRia.VALVIDEX.SpatialControls;
using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    public class PolygonStyle : IPolygonStyle
    {
        /// <summary>
        /// Both styles stay non-null, because InitColorStyle sets them in the constructor and the
        /// setters reject null.
        /// </summary>
        private IColorStyle _exteriorColorStyle;
        private IColorStyle _interiorColorStyle;
        public PolygonStyle()
        {
            InitColorStyle();
        }
        public IColorStyle ExteriorColorStyle
        {
            get
            {
                return _exteriorColorStyle;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("ExteriorColorStyle", "cannot be null!");
                }
                _exteriorColorStyle = value;
            }
        }
        /// <summary>
        /// Runs from the base constructor, so an override executes before the body of a derived
        /// class's constructor.
        /// </summary>
        protected virtual void InitColorStyle()
        {
            _exteriorColorStyle = new BaseColorStyle();
            _interiorColorStyle = new BaseColorStyle();
        }
        public IColorStyle InteriorColorStyle
        {
            get
            {
                return _interiorColorStyle;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("InteriorColorStyle", "cannot be null!");
                }
                _interiorColorStyle = value;
            }
        }   
        #region IPolygonStyle Members

        public void RenderPolygon(Graphics g, Point[] points)
        {
            // Either drawing step is skipped when its color style returns null, so a style can
            // produce only a fill or only an outline.
            System.Drawing.Pen exteriorPen =  ExteriorColorStyle.GetPen();
            System.Drawing.Brush interiorBrush = InteriorColorStyle.GetBrush();
            if (interiorBrush != null)
            {
                // The fill is drawn first so that the outline is painted over its edge rather than
                // covered by it.
                g.FillPolygon(interiorBrush, points);
            }
            if (exteriorPen != null)
            {
                g.DrawPolygon(exteriorPen , points);
            }
        }
        /// <summary>
        /// Only parts with two or more points are drawn. The cursor is reset first, and the array length relies
        /// on part.Count matching the number of points iterated.
        /// </summary>
        public void Render(Graphics g, MapTransform mapTransform, IPart part)
        {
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
                RenderPolygon(g, points);
            }
        }
        #endregion

        #region IStyle Members

        public void ReleaseResources()
        {
            // Frees the resources of both color styles, exterior first.
            _exteriorColorStyle.ReleaseResources();
            _interiorColorStyle.ReleaseResources();
        }
        #endregion
    }
}
