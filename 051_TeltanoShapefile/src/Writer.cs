/*
 * Writes a GeoAPI Featureset to an Esri shapefile through the NetTopologySuite Esri writer.
 * SaveAsSHP deep-copies the features and reprojects the copy, then turns each feature into an NTS
 * geometry with ToGeometry. It derives one dBASE column per attribute name from the values found,
 * writes one record per feature, and finally writes the .cpg file. Geometries and features stay
 * paired by index, and DbfName must be called in the same order as names so that field j matches
 * names[j]. MultiLS is static, so it affects every later call until it is reset.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using DotSpatial.Projections;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri;
using NetTopologySuite.IO.Esri.Shapefiles.Writers;
using Teltano.GeoAPI;

namespace Teltano.Shapefile
{
    /// <summary>
    /// Writes a Featureset as an Esri shapefile (.shp, .shx, .dbf, .prj, .cpg UTF-8), converted from
    /// the set's EPSG to the one asked for.
    /// </summary>
    public static class Writer
    {
        /// <summary>
        /// When set, the lines of a set are written as one MultiLineString record carrying the
        /// first feature's attributes.
        /// </summary>
        public static bool MultiLS { get; set; } = false;

        public static bool SaveAsSHP(Featureset fs, string path, int epsgOut)
        {
            // Returns false before any file is created.
            if (fs == null || fs.Features.Count == 0)
                return false;

            // Features are copied, so the caller's set keeps its coordinates.
            var copy = new Featureset(fs.GeometryType) { EPSG = fs.EPSG, CoordinateType = fs.CoordinateType };
            foreach (Feature f in fs.Features)
                copy.Features.Add(Copy(f));
            // A failed reprojection (null) returns false before any file is written; equal or
            // unset codes skip it.
            if (fs.EPSG > 0 && epsgOut > 0 && fs.EPSG != epsgOut)
            {
                copy = copy.Reproject(fs.EPSG, epsgOut);
                if (copy == null)
                    return false;
            }

            // Every feature must be a Point, Line, Polygon or MultiPolygon, or ToGeometry throws
            // NotSupportedException out of this method.
            var features = copy.Features.Cast<Feature>().ToList();
            var geometries = features.Select(ToGeometry).ToList();
            // Multi-part lines are flattened into their LineStrings first. Only the first feature
            // is kept, so the one record carries its attributes.
            if (MultiLS && copy.GeometryType == GeometryType.Line)
            {
                geometries = new List<Geometry> { new MultiLineString(geometries.SelectMany(Lines).ToArray()) };
                features = features.Take(1).ToList();
            }

            // The union of attribute names across all features, in order of first appearance. A
            // feature without one of them gets a null value in that column.
            var names = new List<string>();
            foreach (var f in features)
                foreach (var a in f.Attributes)
                    if (!names.Contains(a.Name))
                        names.Add(a.Name);

            var dbfNames = new List<string>();
            var options = new ShapefileWriterOptions(ShapeTypeOf(copy.GeometryType, geometries));
            foreach (var n in names)
            {
                // Nulls and empty strings do not decide the column type.
                var values = features.Select(f => f.GetAttribute(n)?.Value).Where(v => v != null && !(v is string s && s == "")).ToList();
                // The name is taken from the shortened, de-duplicated name, and it is recorded as
                // used here, which fixes the column order.
                string dbfName = DbfName(n, dbfNames);
                // The tests run in order: all integers give Int64; a mix of numbers with any float
                // or decimal gives Double; all dates give Date; all bools give Logical; anything
                // else gives Character. Example: {3, 2.5} gives Double, {3, 4L} gives Int64, {"a",
                // 1} gives Character. Character width is the longest UTF-8 byte count of the
                // invariant-culture text, kept between 1 and 254 ("Café" counts as 5).
                if (values.Count > 0 && values.All(v => v is int || v is short || v is long))
                    options.AddNumericInt64Field(dbfName);
                else if (values.Count > 0 && values.All(v => v is double || v is float || v is decimal || v is int || v is long))
                    options.AddNumericDoubleField(dbfName);
                else if (values.Count > 0 && values.All(v => v is DateTime))
                    options.AddDateField(dbfName);
                else if (values.Count > 0 && values.All(v => v is bool))
                    options.AddLogicalField(dbfName);
                else
                    options.AddCharacterField(dbfName, Math.Max(1, Math.Min(254, values.Select(v => Encoding.UTF8.GetByteCount(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture))).DefaultIfEmpty(1).Max())));
            }
            // A set with no attributes gets one "ID" column holding the zero-based record index.
            if (names.Count == 0)
                options.AddNumericInt32Field("ID");
            options.Encoding = Encoding.UTF8;
            // With epsgOut 0 no projection string is set. In that case the coordinates are also
            // left in the set's own EPSG.
            if (epsgOut > 0)
                options.Projection = ProjectionInfo.FromEpsgCode(epsgOut).ToEsriString();

            // GetFullPath gives a folder even for a bare file name, so CreateDirectory always gets
            // a path.
            string folder = Path.GetDirectoryName(Path.GetFullPath(path));
            Directory.CreateDirectory(folder);
            using (var w = NetTopologySuite.IO.Esri.Shapefile.OpenWrite(path, options))
            {
                for (int i = 0; i < features.Count; i++)
                {
                    // geometries[i] belongs to features[i]; in the MultiLS case both lists hold
                    // one entry.
                    w.Geometry = geometries[i];
                    if (names.Count == 0)
                        w.Fields[0].Value = i;
                    for (int j = 0; j < names.Count; j++)
                        w.Fields[j].Value = Value(features[i].GetAttribute(names[j])?.Value, w.Fields[j]);
                    w.Write();
                }
            }
            // Declares the UTF-8 encoding set on the options, for readers of the .dbf.
            File.WriteAllText(Path.ChangeExtension(path, ".cpg"), "UTF-8");
            return true;
        }

        static object Value(object v, NetTopologySuite.IO.Esri.Dbf.Fields.DbfField field)
        {
            // An empty string becomes null in numeric, date and logical columns, but stays "" in
            // character columns.
            if (v == null || (v is string s && s == "" && !(field is NetTopologySuite.IO.Esri.Dbf.Fields.DbfCharacterField)))
                return null;
            if (field is NetTopologySuite.IO.Esri.Dbf.Fields.DbfCharacterField)
                return Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
            if (field is NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt64Field)
                return Convert.ToInt64(v);
            if (field is NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericDoubleField)
                return Convert.ToDouble(v);
            // Date and logical values are passed through as they are.
            return v;
        }

        /// <summary>
        /// dBASE names hold at most 10 characters; a repeated cut name gets a number.
        /// </summary>
        static string DbfName(string name, List<string> used)
        {
            // Example: "RATE_TARGET_A" and "RATE_TARGET_B" both cut to "RATE_TARGE". The second
            // clashes, and with i = 1 it is cut to 9 characters plus "1", giving "RATE_TARG1".
            string n = (name ?? "FIELD").Length > 10 ? name.Substring(0, 10) : (name ?? "FIELD");
            // The comparison ignores case, and the name is shortened just enough for the number
            // suffix so it never exceeds 10 characters.
            for (int i = 1; used.Contains(n, StringComparer.OrdinalIgnoreCase); i++)
                n = n.Substring(0, Math.Min(n.Length, 10 - i.ToString().Length)) + i;
            used.Add(n);
            return n;
        }

        static ShapeType ShapeTypeOf(GeometryType type, List<Geometry> geometries)
        {
            // Any real Z makes the whole file a ZM type; one shape type holds for every record.
            bool z = geometries.Any(g => g.Coordinates.Any(c => !double.IsNaN(c.Z)));
            switch (type)
            {
                case GeometryType.Point: return z ? ShapeType.PointZM : ShapeType.Point;
                case GeometryType.Line: return z ? ShapeType.PolyLineZM : ShapeType.PolyLine;
                // Polygon, MultiPolygon and any other type all fall here and are written as
                // polygons.
                default: return z ? ShapeType.PolygonZM : ShapeType.Polygon;
            }
        }

        static IEnumerable<LineString> Lines(Geometry g)
        {
            if (g is MultiLineString m)
                return m.Geometries.Cast<LineString>();
            // Any geometry that is not a MultiLineString is treated as a single LineString.
            return new[] { (LineString)g };
        }

        static readonly GeometryFactory factory = new GeometryFactory();

        static Coordinate C(FieldData.Point p)
        {
            // Z is written only when the point has one, so 2D points make 2D coordinates.
            return p.Z.HasValue ? new CoordinateZ(p.X, p.Y, p.Z.Value) : new Coordinate(p.X, p.Y);
        }

        /// <summary>
        /// Shapefile rings must be closed. Example: four open corners get the first corner
        /// appended, giving 5 coordinates; an already closed ring is left as is.
        /// </summary>
        static LinearRing R(List<FieldData.Point> pts)
        {
            var cs = pts.Select(C).ToList();
            if (!cs[0].Equals2D(cs[cs.Count - 1]))
                cs.Add(cs[0].Copy());
            return factory.CreateLinearRing(cs.ToArray());
        }

        static NetTopologySuite.Geometries.Polygon P(GeoAPI.Polygon p)
        {
            return factory.CreatePolygon(R(p.OuterRing), p.InnerRings.Select(r => R(r.Points)).ToArray());
        }

        static Geometry ToGeometry(Feature f)
        {
            switch (f)
            {
                case GeoAPI.Point p: return factory.CreatePoint(C(p.point));
                case Line l: return factory.CreateLineString(l.Points.Select(C).ToArray());
                // A single polygon is written as a one-part MultiPolygon, so polygon and
                // multipolygon sets produce the same kind of geometry.
                case GeoAPI.Polygon pg: return factory.CreateMultiPolygon(new[] { P(pg) });
                case GeoAPI.MultiPolygon mp: return factory.CreateMultiPolygon(mp.Polygons.Select(P).ToArray());
            }
            throw new NotSupportedException(f.GetType().Name);
        }

        /// <summary>
        /// Points are rebuilt from X, Y and Z, so reprojecting the copy leaves the caller's
        /// coordinates unchanged.
        /// </summary>
        static FieldData.Point Copy(FieldData.Point p)
        {
            return new FieldData.Point(p.X, p.Y, p.Z);
        }

        static List<FieldData.Point> Copy(List<FieldData.Point> l)
        {
            return l.Select(Copy).ToList();
        }

        static GeoAPI.Polygon Copy(GeoAPI.Polygon p)
        {
            // The attribute list is a new list, but it holds the same entries as the original.
            var n = new GeoAPI.Polygon { OuterRing = Copy(p.OuterRing), Attributes = p.Attributes.ToList() };
            n.InnerRings.AddRange(p.InnerRings.Select(r => new Ring { Points = Copy(r.Points) }));
            return n;
        }

        static Feature Copy(Feature f)
        {
            switch (f)
            {
                case GeoAPI.Point p: return new GeoAPI.Point { point = Copy(p.point), Attributes = p.Attributes.ToList() };
                case Line l: return new Line { Points = Copy(l.Points), Attributes = l.Attributes.ToList() };
                case GeoAPI.Polygon pg: return Copy(pg);
                case GeoAPI.MultiPolygon mp:
                    var m = new GeoAPI.MultiPolygon { Attributes = mp.Attributes.ToList() };
                    m.Polygons.AddRange(mp.Polygons.Select(Copy));
                    return m;
            }
            // Unknown feature kinds stop the copy here, before reprojection or writing.
            throw new NotSupportedException(f.GetType().Name);
        }
    }
}
