using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using RallaRia.RepresentationSystem;
using RallaRia.UnitSystem;
using RallaRia.VALVIDEX.SpatialControls;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using Xunit;

public class ViewerTests
{
    static readonly UnitOfMeasure M = UnitSystemManager.Instance.UnitOfMeasures["m"];
    static readonly UnitOfMeasure Cm = UnitSystemManager.Instance.UnitOfMeasures["cm"];

    static DefShapeLayerBase Square(double x0, double y0, double size)
    {
        DefShapeLayerBase layer = new DefPolygonShapeLayer(M, M);
        DefPart part = layer.NewShape().NewPart();
        part.NewPoint().SetXY(x0, y0);
        part.NewPoint().SetXY(x0 + size, y0);
        part.NewPoint().SetXY(x0 + size, y0 + size);
        part.NewPoint().SetXY(x0, y0 + size);
        return layer;
    }

    static MapTransform Transform(double w, double s, double e, double n, Rectangle screen)
    {
        MapTransform t = new MapTransform();
        t.ProjectionView = new SpatialProjection();
        t.TargetWorldExtent.Set(new BaseNumber(n, M), new BaseNumber(s, M), new BaseNumber(e, M), new BaseNumber(w, M));
        t.UomView = M;
        t.ScreenExtent = screen;
        return t;
    }

    [Fact]
    public void WorldToScreenAndBack()
    {
        // Screen 400x300, target 100x50: scale 4, viewable 100x75 around (50, 25).
        MapTransform t = Transform(0, 0, 100, 50, new Rectangle(0, 0, 400, 300));
        Assert.Equal(100, t.ViewableWorldExtent.Width.SourceValue, 6);
        Assert.Equal(75, t.ViewableWorldExtent.Height.SourceValue, 6);
        Point p = t.WorldToScreen(new DefPointStandAlone(new BaseNumber(75, M), new BaseNumber(25, M)));
        Assert.Equal(new Point(300, 150), p);
        // A point given in centimetres lands on the same pixel.
        Assert.Equal(p, t.WorldToScreen(new DefPointStandAlone(new BaseNumber(7500, Cm), new BaseNumber(2500, Cm))));
        IPoint w = t.ScreenToWorld(new Point(100, 50));
        Assert.Equal(25, w.X.TargetValue, 6);
        Assert.Equal(50, w.Y.TargetValue, 6);
        ISpatialExtent ext = t.ScreenToWorld(new Rectangle(0, 0, 400, 300));
        Assert.Equal(62.5, ext.North.SourceValue, 6);
        Assert.Equal(-12.5, ext.South.SourceValue, 6);
        // A world extent's rectangle starts at its north-west corner.
        DefSpatialExtent area = new DefSpatialExtent();
        area.Set(new BaseNumber(50, M), new BaseNumber(25, M), new BaseNumber(75, M), new BaseNumber(25, M));
        Assert.Equal(new Rectangle(100, 50, 200, 100), t.WorldToScreen(area));
    }

    [Fact]
    public void ZoomAndPan()
    {
        MapTransform t = Transform(0, 0, 100, 100, new Rectangle(0, 0, 200, 200));
        t.ZoomOutBy(0.1);
        Assert.Equal(110, t.TargetWorldExtent.Width.SourceValue, 6);
        Assert.Equal(50, (t.TargetWorldExtent.East.SourceValue + t.TargetWorldExtent.West.SourceValue) / 2, 6);
        t.ZoomInBy(2);
        Assert.Equal(110 / 3.0, t.TargetWorldExtent.Width.SourceValue, 6); // ZoomInBy(2) divides the width by 3
        t.PanUpBy(0.5);
        Assert.Equal(50 + 110 / 3.0 / 2, (t.TargetWorldExtent.North.SourceValue + t.TargetWorldExtent.South.SourceValue) / 2, 6);
        double east = t.ViewableWorldExtent.East.SourceValue;
        t.PanRightBy(0.25);
        Assert.Equal(east + 110 / 3.0 * 0.25, t.ViewableWorldExtent.East.SourceValue, 6);
        MapTransform c = t.Clone();
        c.PanRightBy(1);
        Assert.Equal(east + 110 / 3.0 * 0.25, t.ViewableWorldExtent.East.SourceValue, 6);
    }

    [Fact]
    public void ControlZoomsToAllLayersAndDraws()
    {
        SpatialLayerViewerControl viewer = new SpatialLayerViewerControl { Size = new Size(200, 200) };
        viewer.ProjectionView = new SpatialProjection();
        viewer.AddSpatialLayerViewItem(new SpatialLayerViewItem(Square(0, 0, 10)) { Visible = true });
        Assert.Equal(10, viewer.MapTransform.TargetWorldExtent.North.SourceValue, 6);
        DefShapeLayerBase line = new DefLineShapeLayer(M, M);
        DefPart track = line.NewShape().NewPart();
        track.NewPoint().SetXY(5, 5);
        track.NewPoint().SetXY(30, 5);
        viewer.AddSpatialLayerViewItem(new SpatialLayerViewItem(line) { Visible = true });
        // A line part of one point draws nothing and keeps the other layers drawing.
        DefShapeLayerBase dot = new DefLineShapeLayer(M, M);
        dot.NewShape().NewPart().NewPoint().SetXY(10, 5);
        viewer.AddSpatialLayerViewItem(new SpatialLayerViewItem(dot) { Visible = true });
        viewer.ZoomToExtents();
        Assert.Equal(30, viewer.MapTransform.TargetWorldExtent.East.SourceValue, 6);
        Assert.Equal(0, viewer.MapTransform.TargetWorldExtent.West.SourceValue, 6);

        using (Bitmap bmp = new Bitmap(200, 200))
        {
            viewer.DrawToBitmap(bmp, new Rectangle(0, 0, 200, 200));
            // The line layer (y = 5) is drawn through the styles: black pixels on its row.
            Point p = viewer.MapTransform.WorldToScreen(new DefPointStandAlone(new BaseNumber(25, M), new BaseNumber(5, M)));
            Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(p.X, p.Y).ToArgb());
        }
    }

    [Fact]
    public void LegendRanges()
    {
        VariableRepresentation rep = new VariableRepresentation(1, "length");
        ValueRangeLegend legend = new ValueRangeLegend(rep, M);
        legend.AddLegendEntry(new BaseNumber(1000, Cm), new BaseNumber(2000, Cm), Color.Red);
        legend.AddLegendEntry(0, 10, Color.Green);
        Assert.Equal(Color.Green, legend.GetColor(new BaseNumber(5, M)));
        Assert.Equal(Color.Red, legend.GetColor(new BaseNumber(1500, Cm)));
        Assert.Equal(Color.Empty, legend.GetColor(new BaseNumber(25, M)));
        Assert.Equal(0, legend.Minimum.TargetValue, 6);
        Assert.Equal(20, legend.Maximum.TargetValue, 6);
        legend.ReadjustToMinMax(0, 100);
        Assert.Equal(Color.Red, legend.GetColor(new BaseNumber(75, M)));
        IList rows = legend.GetLegendViewInfo();
        Assert.Equal(2, rows.Count);
        Assert.Equal("0.00 - 50.00 (m)", ((LegendItemViewInfo)rows[0]).Text.Replace(',', '.'));
        legend.Transparency = 128;
        Assert.Equal(128, legend.GetColor(new BaseNumber(75, M)).A);
    }
}
