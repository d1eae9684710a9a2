/*
 * A Windows Forms control that draws spatial layer view items and annotations through a
 * MapTransform it owns. Painting goes through two bitmaps. The cached view holds the layers and
 * fixed annotations and is redrawn only when _viewDirty is set. The double buffer copies the
 * cache, adds sprite annotations on every paint and is then drawn to the window. Adding items or
 * annotations, zooming, panning and changing the projection all set the dirty flag. The public
 * add, zoom and pan methods leave the repaint to the caller, while the mouse wheel handler and
 * Transparent invalidate the control themselves.
 */
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing.Imaging;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.SpatialControls;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// Control to display a layer on a cartesian system.  It uses double buffering and viewport cache,
    /// so it redraw window movements quite smoothly.  The viewport cache is dirty when:
    /// the map transformation has been changed,
    /// the spatial layer view items or annotations are changed
    /// </summary>
    public class SpatialLayerViewerControl : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Chosen once for the process: 16-bit RGB when the Mono.Runtime type is absent, 32-bit
        /// otherwise.
        /// </summary>
        private static readonly PixelFormat ScreenBufferPixelFormat = System.Type.GetType("Mono.Runtime") == null ? PixelFormat.Format16bppRgb555 : PixelFormat.Format32bppRgb; // libgdiplus (Mono) draws on no 16-bit bitmap
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;
        /// <summary>
        /// Holds the layers and fixed annotations as last drawn. It is replaced whenever the client
        /// size changes.
        /// </summary>
        private Bitmap _bitmapCachedView;
        /// <summary>
        /// Kept the same size as the cached view and rebuilt together with it.
        /// </summary>
        private Bitmap _bitmapDoubleBuffer;
        private ArrayList _spatialLayerViewItems = new ArrayList();
        private MapTransform _mapTransform = new MapTransform();
        private ArrayList _annotationsFixed = new ArrayList();
        /// <summary>
        /// Starts true so that the first paint builds the cache.
        /// </summary>
        private bool _viewDirty = true;
        private SolidBrush _backgroundBrush = new SolidBrush(Color.White);
        private ArrayList _annotationsSprite = new ArrayList();
        public SpatialLayerViewerControl()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
            // With Opaque set and OnPaintBackground left empty, the control never erases its
            // background. Paint covers every pixel by filling the buffers with the background
            // brush.
            SetStyle(ControlStyles.UserPaint | ControlStyles.Opaque | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer, true);
        }
        /// <summary>
        /// Mark the cached view dirty and redraw
        /// </summary>
        public override void Refresh()
        {
            ClearCachedView();
            base.Refresh();
        }
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                    components.Dispose();
                if (_bitmapCachedView != null)
                {
                    _bitmapCachedView.Dispose();
                }
            }
            base.Dispose( disposing );
        }

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
        private void InitializeComponent()
        {
            // 
            // SpatialLayerViewerControl
            // 
            this.Name = "SpatialLayerViewerControl";
            this.Size = new System.Drawing.Size(376, 320);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.SpatialLayerViewerControl_Paint);
            this.MouseWheel += new System.Windows.Forms.MouseEventHandler(this.SpatialLayerViewerControl_MouseWheel);            
        }
        #endregion

        public void AddSpatialLayerViewItem(SpatialLayerViewItem spatialLayerViewItem)
        {
            spatialLayerViewItem.Parent = this;
            _spatialLayerViewItems.Add(spatialLayerViewItem);
            // A new item sets the view only while the target extent is null. The item's extent,
            // computed in the current projection, becomes the target, and its unit becomes the
            // view unit. Later items keep the current view until ZoomToExtents is called. An item
            // whose extent is null leaves the target null, so the next item gets the chance.
            if (_mapTransform.TargetWorldExtent.IsNull())
            {
                SpatialLayerOperator slo = new SpatialLayerOperator(spatialLayerViewItem.SpatialLayer);
                ISpatialExtent se = slo.ComputeExtent(_mapTransform.ProjectionView);
                if (!se.IsNull())
                {
                    _mapTransform.TargetWorldExtent.Set(se.North, se.South, se.East, se.West);
                    _mapTransform.UomView = se.North.SourceUnitOfMeasure;
                }
            }
            _viewDirty = true;
        }
        /// <summary>
        /// Annotation that don't move when map scale or map transformation move
        /// </summary>
        /// <param name="annotation"></param>
        public void AddAnnotation(IAnnotation annotation)
        {
            _annotationsFixed.Add(annotation);
            _viewDirty = true;
        }
        /// <summary>
        /// Annotations that follow mouse or not related with map transformation
        /// </summary>
        /// <param name="annotation"></param>
        public void AddSpriteAnnotation(IAnnotation annotation)
        {
            _annotationsSprite.Add(annotation);
            _viewDirty = true;
        }
        /// <summary>
        /// Set the target extent to the combined extents of all spatial layer view items
        /// </summary>
        public void ZoomToExtents()
        {
            // Empties the transform's own target extent. The operator built on that same object
            // then extends it by each item's extent in the current projection. With no items the
            // target stays null, and Recompute keeps the previous scale.
            _mapTransform.TargetWorldExtent.SetNull();
            SpatialExtentOperator combinedSpatialExtentOperator = new SpatialExtentOperator(_mapTransform.TargetWorldExtent);
            foreach (SpatialLayerViewItem spatialLayerViewItem in _spatialLayerViewItems)
            {
                SpatialLayerOperator spatialLayerOperator = new SpatialLayerOperator(spatialLayerViewItem.SpatialLayer);
                ISpatialExtent se = spatialLayerOperator.ComputeExtent(_mapTransform.ProjectionView);
                combinedSpatialExtentOperator.Extend(se);
            }
            _mapTransform.Recompute();
            _viewDirty = true;
        }
        public void ZoomOutBy(double factor)
        {
            _mapTransform.ZoomOutBy(factor);
            _viewDirty = true;
        }
        public void PanUpBy(double factor)
        {
            _mapTransform.PanUpBy(factor);
            _viewDirty = true;
        }
        public void PanRightBy(double factor)
        {
            _mapTransform.PanRightBy(factor);
            _viewDirty = true;
        }

        public ISpatialExtent ViewableExtent
        {
            get
            {
                return _mapTransform.ViewableWorldExtent;
            }
        }
        /// <summary>
        /// Render cached image, sprite images and annotations to buffer then render the buffer to the window
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SpatialLayerViewerControl_Paint(object sender, PaintEventArgs e)
        {
            Rectangle clientRectangle = ClientRectangle;
            // Assigning the client rectangle recomputes the scale and viewable extent on every
            // paint, which also applies any pending pans.
            _mapTransform.ScreenExtent = clientRectangle;
            if (_bitmapCachedView == null)
            {
                _bitmapCachedView = new Bitmap(clientRectangle.Width, clientRectangle.Height, ScreenBufferPixelFormat);                
                _viewDirty = true;
            }
            if (_bitmapDoubleBuffer == null)
            {
                _bitmapDoubleBuffer = new Bitmap(clientRectangle.Width, clientRectangle.Height, ScreenBufferPixelFormat); 
            }
            // A resize replaces both bitmaps with bitmaps of the new size and forces a full redraw
            // of the cache.
            if ((_bitmapCachedView.Width != clientRectangle.Width) || (_bitmapCachedView.Height != clientRectangle.Height))
            {
                _bitmapCachedView.Dispose();
                _bitmapDoubleBuffer.Dispose();
                _bitmapCachedView = new Bitmap(clientRectangle.Width, clientRectangle.Height, ScreenBufferPixelFormat);
                _bitmapDoubleBuffer = new Bitmap(clientRectangle.Width, clientRectangle.Height, ScreenBufferPixelFormat);
                _viewDirty = true;
            }
            if (_viewDirty)
            {                
                Graphics gCachedView = Graphics.FromImage(_bitmapCachedView);
                gCachedView.FillRectangle(_backgroundBrush, clientRectangle);                
                // Items are drawn from last to first, so the first added item ends up on top.
                for (int iSpatialLayerViewItem = _spatialLayerViewItems.Count - 1; iSpatialLayerViewItem >= 0; --iSpatialLayerViewItem)
                {
                    SpatialLayerViewItem spatialLayerViewItem = _spatialLayerViewItems[iSpatialLayerViewItem] as SpatialLayerViewItem;
                    if (spatialLayerViewItem != null)
                    {
                        spatialLayerViewItem.Render(gCachedView, _mapTransform);
                    }
                }
                // Fixed annotations go into the cache after the layers, so they cover the layers
                // and are redrawn only along with the cache.
                foreach (IAnnotation annotation in _annotationsFixed)
                {
                    annotation.Draw(gCachedView, _mapTransform);
                }
                gCachedView.Dispose();
                _viewDirty = false;
            }
            {
                Graphics gDoubleBuffer = Graphics.FromImage(_bitmapDoubleBuffer);
                // Sprite annotations are drawn over a fresh copy of the cache on every paint.
                // Moving a sprite therefore needs only Invalidate, not a dirty cache.
                gDoubleBuffer.FillRectangle(_backgroundBrush, clientRectangle);
                gDoubleBuffer.DrawImage(_bitmapCachedView, 0, 0);
                foreach (IAnnotation annotationSprite in _annotationsSprite)
                {
                    annotationSprite.Draw(gDoubleBuffer, _mapTransform);
                }
                gDoubleBuffer.Dispose();
                e.Graphics.DrawImage(_bitmapDoubleBuffer, 0, 0);
            }
        }
        protected override void OnPaintBackground(PaintEventArgs e)
        {
        }
        private void SpatialLayerViewerControl_MouseWheel(object sender, MouseEventArgs e)
        {
            // Delta is 120 per wheel notch, so one notch away from the user with 3 scroll lines
            // gives 3. Integer division drops partial notches: a delta of 20 with 3 lines gives 0.
            // Notches toward the user give negative counts.
            int mouseWheelScrollLines = e.Delta * SystemInformation.MouseWheelScrollLines / 120;
            // ModifierKeys must equal a single key, so Shift with Control falls through to the
            // vertical pan. A count of 3 gives PanRightBy(0.75) with Shift, ZoomOutBy(0.3) with
            // Control and PanUpBy(0.75) otherwise. Negative counts pan the other way and shrink
            // the extent.
            if (Control.ModifierKeys == Keys.Shift)
            {
                PanRightBy(mouseWheelScrollLines * 0.25);
            }
            else if (Control.ModifierKeys == Keys.Control)
            {
                ZoomOutBy(mouseWheelScrollLines * 0.1);
            }
            else
            {                
                PanUpBy(mouseWheelScrollLines * 0.25);
            }
            ClearCachedView();
            Invalidate();
        }
        /// <summary>
        /// Write-only. It passes the value to every item and forces a redraw.
        /// </summary>
        public int Transparent
        {
            set
            {
                foreach (SpatialLayerViewItem spatialLayerViewItem in _spatialLayerViewItems)
                {
                    spatialLayerViewItem.Transparent = value;
                }
                ClearCachedView();
                Invalidate();
            }
        }
        /// <summary>
        /// Exposes the item list itself, typed only for enumeration.
        /// </summary>
        public IEnumerable ViewItems
        {
            get
            {
                return _spatialLayerViewItems;
            }
        }

        public SpatialProjection ProjectionView
        {
            get
            {
                return _mapTransform.ProjectionView;
            }
            set
            {
                // A new projection changes the world coordinates, so the view is reset to the
                // combined extents in that projection.
                _mapTransform.ProjectionView = value;
                ZoomToExtents();
            }
        }

        public MapTransform MapTransform
        {
            get
            {
                return _mapTransform;
            }
        }

        /// <summary>
        /// Only sets the flag; the cache is rebuilt on the next paint.
        /// </summary>
        public void ClearCachedView()
        {
            _viewDirty = true;
        }
    }
}
