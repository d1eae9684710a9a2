// Stand-in for Autodesk.Civil.DatabaseServices.Styles (surface styles) of the Civil 3D host.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Newtonsoft.Json.Linq;
using AcColor = Autodesk.AutoCAD.Colors.Color;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public enum SurfaceDisplayStyleType { Points = 0, Triangles = 1, Border = 2, Boundary = 2, MajorContour = 3, MinorContour = 4, UserContours = 5, Gridded = 6, Directions = 7, Elevations = 8, Slopes = 9, SlopeArrows = 10, Watersheds = 11 }
    public enum ContourSmoothingType { AddVertices = 1 }
    public enum ColorSchemeType { RedToBlue = 1, Black = 40 }
    public enum SurfaceDisplay3dType { FlattenToElevation = 1 }

    public class DisplayStyle
    {
        public bool Visible { get; set; }
        public AcColor Color { get; set; } = AcColor.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 7);
        public string Layer { get; set; } = "0";
        public double LinetypeScale { get; set; } = 1;
    }
    public class ContourStyle
    {
        public bool SmoothContours { get; set; }
        public ContourSmoothingType SmoothingType { get; set; } = ContourSmoothingType.AddVertices;
        public int SmoothingFactor { get; set; } = 5;
        public ColorSchemeType MajorContourColorScheme { get; set; }
        public double BaseElevationInterval { get; set; }
        public double MajorContourInterval { get; set; } = 5;
        public double MinorContourInterval { get; set; } = 1;
    }
    public class BoundaryStyle { public bool DisplayExteriorBoundaries { get; set; } = true; public bool DisplayInteriorBoundaries { get; set; } = true; }
    public class SlopeArrowStyle { public double ArrowScale { get; set; } = 1; }
    public class GridStyle
    {
        public double PrimaryGridInterval { get; set; } = 10; public double SecondaryGridInterval { get; set; } = 10;
        public SurfaceDisplay3dType DisplayMode { get; set; } public double FlattenToElevationBy { get; set; }
    }

    public class SurfaceStyle : DBObject
    {
        public string Name { get; set; } = "";
        readonly Dictionary<SurfaceDisplayStyleType, DisplayStyle> plan = new Dictionary<SurfaceDisplayStyleType, DisplayStyle>();
        readonly Dictionary<SurfaceDisplayStyleType, DisplayStyle> model = new Dictionary<SurfaceDisplayStyleType, DisplayStyle>();
        public ContourStyle ContourStyle { get; } = new ContourStyle();
        public BoundaryStyle BoundaryStyle { get; } = new BoundaryStyle();
        public SlopeArrowStyle SlopeArrowStyle { get; } = new SlopeArrowStyle();
        public GridStyle GridStyle { get; } = new GridStyle();
        static DisplayStyle Get(Dictionary<SurfaceDisplayStyleType, DisplayStyle> d, SurfaceDisplayStyleType t) { if (!d.TryGetValue(t, out var s)) d[t] = s = new DisplayStyle(); return s; }
        public DisplayStyle GetDisplayStylePlan(SurfaceDisplayStyleType t) => Get(plan, t);
        public DisplayStyle GetDisplayStyleModel(SurfaceDisplayStyleType t) => Get(model, t);

        /// <summary>
        /// Only the name, the base, major and minor contour intervals, the smoothing flag, the plan
        /// display styles (visibility, color and layer) and the two boundary flags are written.
        /// Model display styles, linetype scale, smoothing type and factor, color scheme, slope
        /// arrow and grid settings go back to their defaults after a save and load, whereas Civil
        /// 3D keeps the whole style in the drawing.
        /// </summary>
        internal override void Save(JObject o)
        {
            o["name"] = Name;
            o["contour"] = new JObject { ["base"] = ContourStyle.BaseElevationInterval, ["major"] = ContourStyle.MajorContourInterval, ["minor"] = ContourStyle.MinorContourInterval, ["smooth"] = ContourStyle.SmoothContours };
            o["plan"] = new JObject(plan.Select(kv => new JProperty(kv.Key.ToString(), new JObject { ["visible"] = kv.Value.Visible, ["color"] = kv.Value.Color.Save(), ["layer"] = kv.Value.Layer })));
            o["boundary"] = new JObject { ["exterior"] = BoundaryStyle.DisplayExteriorBoundaries, ["interior"] = BoundaryStyle.DisplayInteriorBoundaries };
        }
        internal override void Load(JObject o)
        {
            Name = (string)o["name"] ?? "";
            var c = o["contour"]; if (c != null) { ContourStyle.BaseElevationInterval = (double)c["base"]; ContourStyle.MajorContourInterval = (double)c["major"]; ContourStyle.MinorContourInterval = (double)c["minor"]; ContourStyle.SmoothContours = (bool?)c["smooth"] ?? false; }
            foreach (var p in (o["plan"] as JObject)?.Properties() ?? Enumerable.Empty<JProperty>())
            {
                var d = GetDisplayStylePlan((SurfaceDisplayStyleType)Enum.Parse(typeof(SurfaceDisplayStyleType), p.Name));
                d.Visible = (bool)p.Value["visible"]; d.Color = AcColor.Load((string)p.Value["color"]); d.Layer = (string)p.Value["layer"];
            }
            var b = o["boundary"]; if (b != null) { BoundaryStyle.DisplayExteriorBoundaries = (bool)b["exterior"]; BoundaryStyle.DisplayInteriorBoundaries = (bool)b["interior"]; }
        }
    }
}
