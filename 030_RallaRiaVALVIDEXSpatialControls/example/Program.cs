// Example of 030: a form with the map viewer showing a polygon layer and a line layer.
// Run: dotnet build example/ViewerExample.csproj, then mono example/bin/Debug/net48/ViewerExample.exe [seconds] (closes itself after the given seconds, if any).
using System;
using System.Windows.Forms;
using RallaRia.UnitSystem;
using RallaRia.VALVIDEX.SpatialControls;
using RallaRia.VALVIDEX.SpatialTools;

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        UnitOfMeasure m = UnitSystemManager.Instance.UnitOfMeasures["m"];
        DefShapeLayerBase field = new DefPolygonShapeLayer(m, m);
        DefPart ring = field.NewShape().NewPart();
        // The five vertices span x 0..400 and y 0..320, and the first vertex is not repeated at
        // the end.
        foreach (var xy in new[] { (0, 0), (400, 0), (400, 250), (150, 320), (0, 250) }) ring.NewPoint().SetXY(xy.Item1, xy.Item2);
        DefShapeLayerBase tracks = new DefLineShapeLayer(m, m);
        // y takes 30, 70, 110, 150, 190 and 230, giving six tracks from x 20 to 380 that lie
        // inside the ring.
        for (int y = 30; y < 250; y += 40)
        {
            DefPart track = tracks.NewShape().NewPart();
            track.NewPoint().SetXY(20, y);
            track.NewPoint().SetXY(380, y);
        }

        SpatialLayerViewerControl viewer = new SpatialLayerViewerControl { Dock = DockStyle.Fill };
        viewer.ProjectionView = new SpatialProjection();
        viewer.AddSpatialLayerViewItem(new SpatialLayerViewItem(tracks) { Visible = true });
        viewer.AddSpatialLayerViewItem(new SpatialLayerViewItem(field) { Visible = true, DrawPolygons = true });
        viewer.ZoomToExtents();
        // ZoomOutBy runs after ZoomToExtents, so it acts on the view already fitted to both
        // layers.
        viewer.ZoomOutBy(0.1);

        Form form = new Form { Text = "SpatialLayerViewerControl", Width = 640, Height = 480 };
        form.Controls.Add(viewer);
        // With an argument of 5 the timer fires after 5000 ms and closes the form, which ends
        // Application.Run; a non-numeric argument makes int.Parse throw before the form is shown.
        if (args.Length > 0)
        {
            Timer timer = new Timer { Interval = int.Parse(args[0]) * 1000 };
            timer.Tick += (s, e) => form.Close();
            timer.Start();
        }
        Application.Run(form);
    }
}
