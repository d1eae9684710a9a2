/*
 * Draws points as circle outlines centered on their screen positions. Render resets the part's
 * point cursor, converts each world point to screen coordinates through the map transform, and
 * hands the array to the per-point renderer. Drawing uses the pen from the color style and is
 * skipped when that style's color is Color.Empty. Size and a cached half size are kept in step, so
 * each circle's bounding box is centered on its point. Dispose releases the color style's
 * resources and drops the reference.
 */
using System;
using System.Drawing;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// Point style that renders each point as a circle.
    /// </summary>
    public class  CirclePointStyle : IPointStyle
    {
        public CirclePointStyle()
        {
            // Field initializers have already run here, so _size is 3 and the half size starts at
            // 1.5.
            InitColorStyle();
            _halfSize = _size/2;
        }

        /// <summary>
        /// Subclasses can override this to install a different default color style; it runs from
        /// the constructor before any rendering.
        /// </summary>
        protected virtual void InitColorStyle()
        {
            _colorStyle = new BaseColorStyle();
        }

        private double _size = 3;

        /// <summary>
        /// The size of the point. 
        /// </summary>
        public double Size
        {
            set
            {
                _size = value;
                // The half size is recomputed on every set so that the circle offset always
                // matches the current size.
                _halfSize = _size/2.0;  
            }
            get
            {
                return _size;
            }
        }

        private IColorStyle _colorStyle;

        public IColorStyle ColorStyle
        {
            get { return _colorStyle; }
            set
            {
                // A null color style is rejected because rendering and resource release call into
                // it without checking.
                if(null == value)
                {
                    throw new ArgumentNullException("ColorStyle", "cannot be null!");
                }
                _colorStyle = value;
            }
        }

        public void ReleaseResources()
        {
            _colorStyle.ReleaseResources();
        }

        public void RenderPoint(Graphics g, Point point)
        {
            if(Color.Empty != _colorStyle.Color)
            {
                Console.WriteLine("{0}, {1}", point.X, point.Y);
                // The bounding box is offset by the half size so the circle is centered on the
                // point. Example: a point at (10, 10) with size 3 gives (int)8.5 = 8 for both
                // corners and a 3 by 3 box.
                g.DrawEllipse( _colorStyle.GetPen(), (int)(point.X - _halfSize), (int)(point.Y - _halfSize), (int)_size, (int)_size );
            }
        }

        public void RenderPoint(Graphics g, Point[] points)
        {
            // The color is checked here once, before the loop, and each single-point call checks
            // it again.
            if(Color.Empty != _colorStyle.Color)
            {
                foreach(Point point in points)
                {
                    RenderPoint(g, point);
                }
            }
        }

        #region IPointStyle Members

        private double _halfSize;

        /// <summary>
        /// Renders the points of the <c>IPart</c> on the specified 
        /// <param name="g"><c>Graphics</c></param>
        /// object, using an instance of <c>MapTransform</c>,
        /// with this point style.
        /// </summary>
        /// <param name="g"></param>
        /// <param name="mapTransform"></param>
        /// <param name="part"></param>
        public void Render(Graphics g, MapTransform mapTransform, RallaRia.VALVIDEX.SpatialTools.Interfaces.IPart part)
        {
            if (part.Count > 0)
            {
                // The array is sized from part.Count and filled in cursor order, one screen point
                // per world point.
                Point[] points = new Point[part.Count];
                int count = 0;
                // The cursor is reset first so that a previous traversal of the same part does not
                // shorten this one.
                part.ResetPointCursor();
                while (part.MoveToNextPoint())
                {
                    points[count] = mapTransform.WorldToScreen(part.CurrentPoint);
                    count++;
                }

                RenderPoint(g, points);
            }
        }

        #endregion

        #region IDisposable Members

        bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);		
        }

        private void Dispose(bool disposing) 
        {
            // Protect from being called multiple times.
            if(!disposed) 
            {
                if(disposing) 
                {
                    // Clean up all managed resources.
                    ReleaseResources();
                }
                _colorStyle = null;
            }
            // The flag is set whether or not this call did any work, so repeated Dispose calls do
            // nothing further.
            disposed = true;
        }

        #endregion
    }
}
