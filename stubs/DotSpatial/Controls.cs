// Stands in for the DotSpatial.Controls 1.x Map (not served by a registry): a control that holds feature
// layers read from shapefiles and paints their polygons, lines and points with each layer's symbolizer
// on its background colour, scaled to the extent set by ZoomToMaxExtent.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using DotSpatial.Data;
using DotSpatial.Symbology;
using DotSpatial.Topology;

namespace DotSpatial.Controls
{
    public enum FunctionMode { None, Pan, ZoomIn, ZoomOut, Info, Select }
    public enum ActionMode { Prompt, PromptOnce, Always, Never, Default }

    public interface ILegend { }

    public class MapFrame
    {
        readonly Control _map;
        internal MapFrame(Control map) { _map = map; }
        public Rectangle ImageRectangle { get { return new Rectangle(0, 0, _map.Width, _map.Height); } }
    }

    public class Map : Control
    {
        readonly List<IFeatureLayer> _layers = new List<IFeatureLayer>();
        double _minX, _minY, _maxX = 1, _maxY = 1;

        public Map() { MapFrame = new MapFrame(this); BackColor = Color.White; }

        public MapFrame MapFrame { get; }
        public List<IFeatureLayer> Layers { get { return _layers; } }
        public bool CollectAfterDraw { get; set; }
        public bool CollisionDetection { get; set; }
        public bool ExtendBuffer { get; set; }
        public FunctionMode FunctionMode { get; set; }
        public bool IsBusy { get; set; }
        public bool IsZoomedToMaxExtent { get; set; }
        public ILegend Legend { get; set; }
        public IProgressHandler ProgressHandler { get; set; }
        public ActionMode ProjectionModeDefine { get; set; }
        public ActionMode ProjectionModeReproject { get; set; }
        public bool RedrawLayersWhileResizing { get; set; }
        public bool SelectionEnabled { get; set; }

        /// <summary>
        /// The map keeps the size its form gives it when the form scales to its font (as at 96 dpi on
        /// Windows): callers size their images from it. Mono's default font would otherwise grow it.
        /// </summary>
        protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
        {
            base.ScaleControl(factor, specified & BoundsSpecified.Location);
        }

        /// <summary>Reads the shapefile now (the file may be overwritten later) and adds it as a layer.</summary>
        public IFeatureLayer AddLayer(string path)
        {
            var layer = new FeatureLayer(FeatureSet.Open(path));
            _layers.Add(layer);
            Invalidate();
            return layer;
        }

        public void ClearLayers() { _layers.Clear(); Invalidate(); }

        /// <summary>Shows all layers, centred, with the same scale on both axes.</summary>
        public void ZoomToMaxExtent()
        {
            var cs = _layers.SelectMany(l => l.DataSet.Features).SelectMany(f => f.Coordinates).ToList();
            if (cs.Count == 0) return;
            _minX = cs.Min(c => c.X); _maxX = cs.Max(c => c.X); _minY = cs.Min(c => c.Y); _maxY = cs.Max(c => c.Y);
            double w = Math.Max(_maxX - _minX, 1e-9), h = Math.Max(_maxY - _minY, 1e-9);
            double scale = Math.Max(w / Math.Max(Width, 1), h / Math.Max(Height, 1));
            double cx = (_minX + _maxX) / 2, cy = (_minY + _maxY) / 2;
            _minX = cx - scale * Width / 2; _maxX = cx + scale * Width / 2;
            _minY = cy - scale * Height / 2; _maxY = cy + scale * Height / 2;
            IsZoomedToMaxExtent = true;
            Invalidate();
        }

        PointF ToPixel(Coordinate c)
        {
            return new PointF((float)((c.X - _minX) / (_maxX - _minX) * Width), (float)((_maxY - c.Y) / (_maxY - _minY) * Height));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            g.SmoothingMode = SmoothingMode.None;
            g.ResetClip(); // Mono's DrawToBitmap clips to the control's bounds in its parent
            g.Clear(BackColor);
            foreach (IFeatureLayer layer in _layers)
            {
                var sym = layer.Symbolizer as PolygonSymbolizer ?? new PolygonSymbolizer();
                using (var fill = new SolidBrush(sym.FillColor))
                using (var pen = new Pen(sym.OutlineColor, (float)Math.Max(1, sym.OutlineWidth)))
                    foreach (IFeature f in layer.DataSet.Features)
                        Paint(g, f.BasicGeometry, fill, pen);
            }
            base.OnPaint(e);
        }

        void Paint(Graphics g, IBasicGeometry geometry, Brush fill, Pen pen)
        {
            switch (geometry)
            {
                case Polygon p:
                    using (var path = new GraphicsPath(FillMode.Alternate))
                    {
                        foreach (ILinearRing r in new[] { p.ExteriorRing }.Concat(p.Holes))
                            path.AddPolygon(r.Coordinates.Select(ToPixel).ToArray());
                        g.FillPath(fill, path);
                        g.DrawPath(pen, path);
                    }
                    break;
                case MultiPolygon mp:
                    foreach (Polygon p in mp.Polygons) Paint(g, p, fill, pen);
                    break;
                case MultiLineString ml:
                    foreach (LineString l in ml.LineStrings) Paint(g, l, fill, pen);
                    break;
                case LineString l:
                    if (l.Coordinates.Count > 1) g.DrawLines(pen, l.Coordinates.Select(ToPixel).ToArray());
                    break;
                case null:
                    break;
                default:
                    foreach (Coordinate c in geometry.Coordinates)
                    {
                        PointF pt = ToPixel(c);
                        g.FillRectangle(fill, pt.X - 2, pt.Y - 2, 4, 4);
                    }
                    break;
            }
        }
    }
}
