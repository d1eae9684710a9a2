/*
 * Exports one field as WGS84 shapefiles through DotSpatial. The constructor sets up licensing and
 * records authorization once. ExportWELBEBEX checks that record and builds the folder name. It
 * then fills a polygon set from the boundaries and a line set from the AB lines, AB curves and
 * adaptive curves, and writes each set that is not empty. Every failure, the licence check
 * included, goes through the single catch.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using Teltano.FieldData;
using Teltano.Licensing;

namespace Teltano.WELBEBEX
{
    /// <summary>
    /// Writes one field for a Welbebex display as WGS84 shapefiles in
    /// &lt;output&gt;/&lt;client&gt;-&lt;farm&gt;-&lt;field&gt;/: Boundaries.shp (polygons: NAME,
    /// TYPE External/Internal) and Lines.shp (lines: NAME, TYPE ABLine/ABCurve/Adaptive, GROUP).
    /// Errors are kept in _exception and the call returns false.
    /// </summary>
    public class WELBEBEX_EXPORT
    {
        public bool authorized { get; private set; }
        public Exception _exception;
        private string _outputPath = "";

        public WELBEBEX_EXPORT(string secret, string outputPath)
        {
            LicenseProvider.Initialize(secret, "");
            // This is checked once per instance, so the export never asks the licence provider
            // again.
            authorized = LicenseProvider.ValidateFeature("WELBEBEX-EXP");
            _outputPath = outputPath;
        }

        public bool ExportWELBEBEX(Field field)
        {
            try
            {
                if (!authorized)
                    throw LicenseProvider.exception;

                // Null parts become empty, and characters that are not allowed in paths are
                // removed before trimming. For example, "A/B", " Farm " and null give "AB-Farm-".
                string name = string.Join("-", new[] { field.ClientName, field.FarmName, field.FieldName }
                    .Select(s => Regex.Replace(s ?? "", "[\\\\/:*?\"<>|]", "").Trim()));
                string folder = Path.Combine(_outputPath, name);

                var bnds = new FeatureSet(FeatureType.Polygon);
                bnds.DataTable.Columns.Add(new DataColumn("NAME", typeof(string)));
                bnds.DataTable.Columns.Add(new DataColumn("TYPE", typeof(string)));
                // A ring needs at least three points, so shorter boundaries are skipped. A null
                // Points list also fails the test and is skipped.
                foreach (var b in field.Boundaries?.Where(x => x.Points?.Count > 2) ?? Enumerable.Empty<Boundary>())
                {
                    var row = bnds.AddFeature(new Polygon(b.Points.ToCoordinate())).DataRow;
                    row["NAME"] = b.Name ?? "";
                    row["TYPE"] = b.Type == Boundary.BoundaryType.External ? "External" : "Internal";
                }

                var lines = new FeatureSet(FeatureType.Line);
                lines.DataTable.Columns.Add(new DataColumn("NAME", typeof(string)));
                lines.DataTable.Columns.Add(new DataColumn("TYPE", typeof(string)));
                lines.DataTable.Columns.Add(new DataColumn("GROUP", typeof(string)));
                void AddLine(List<FieldData.Point> pts, string n, string t, string g)
                {
                    // A line with fewer than two points is dropped without an error.
                    if (pts == null || pts.Count < 2) return;
                    var row = lines.AddFeature(new LineString(pts.ToCoordinate())).DataRow;
                    row["NAME"] = n ?? ""; row["TYPE"] = t; row["GROUP"] = g ?? "";
                }
                foreach (var l in field.ABLines ?? new List<ABLine>())
                    AddLine(new List<FieldData.Point> { l.A, l.B }, l.Name, "ABLine", "");
                foreach (var c in field.ABCurves ?? new List<ABCurve>())
                    AddLine(c.Points, c.Name, "ABCurve", "");
                foreach (var a in field.Adaptives ?? new List<AdaptiveCurve>())
                    AddLine(a.Points, a.Name, "Adaptive", a.Group);

                // This test runs before CreateDirectory, so an empty field leaves no folder
                // behind.
                if (bnds.Features.Count == 0 && lines.Features.Count == 0)
                    throw new Exception("Empty Field");

                Directory.CreateDirectory(folder);
                foreach (var fs in new[] { bnds, lines })
                {
                    // An empty set writes no file, so the folder may hold only one of the two
                    // shapefiles.
                    if (fs.Features.Count == 0) continue;
                    fs.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                    // The true argument overwrites shapefiles that already exist from an earlier
                    // export.
                    fs.SaveAs(Path.Combine(folder, fs == bnds ? "Boundaries.shp" : "Lines.shp"), true);
                }
                return true;
            }
            catch (Exception ex)
            {
                // A later successful call does not reset this, so the field may still hold an
                // older failure.
                _exception = ex;
                return false;
            }
        }
    }
}
