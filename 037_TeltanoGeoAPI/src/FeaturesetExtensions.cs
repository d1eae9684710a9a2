using System;
using System.Collections.Generic;
using System.Linq;
using Teltano.FieldData;
using Teltano.Utils;
using NtsGeom = NetTopologySuite.Geometries;

namespace Teltano.GeoAPI
{
    public static class FeaturesetExtensions
    {
        /// <summary>
        /// Gives every feature the same attribute names, in the order they first appear over the
        /// features; an attribute a feature lacks is added with a null value.
        /// </summary>
        public static void AddMissingFields(this List<dynamic> features)
        {
            var names = new List<string>();
            foreach (Feature f in features)
                foreach (var a in f.Attributes)
                    if (!names.Contains(a.Name))
                        names.Add(a.Name);
            foreach (Feature f in features)
            {
                var have = f.Attributes;
                f.Attributes = names.Select(n => have.FirstOrDefault(a => a.Name == n) ?? new Attribute(n, null)).ToList();
            }
        }

        /// <summary>
        /// The layers of a field, each a set in epsgIn (null when the field has none of that kind):
        /// field = external boundaries, area = internal boundaries, haExt/haInt = external and
        /// internal headlands as lines, lines = adaptive curves, one set per group, cab = AB curves,
        /// lab = AB lines, points = flags. Every feature starts with CLIENT, FARM, FIELD, NAME;
        /// includeAtts adds the AGKID and the measures of the object.
        /// </summary>
        public static (Featureset field, Featureset area, Featureset haExt, Featureset haInt, List<Featureset> lines, Featureset cab, Featureset lab, Featureset points)
            ToFeatureset(this Field field, int epsgIn, int epsgOut, bool includeAtts)
        {
            var ext = field.Boundaries.Where(b => b.Type == Boundary.BoundaryType.External).ToList();
            var inn = field.Boundaries.Where(b => b.Type == Boundary.BoundaryType.Internal).ToList();
            var fsField = NewSet(GeometryType.Polygon, epsgIn);
            foreach (var b in ext)
                fsField.AddFeature(BoundaryPolygon(field, b, includeAtts));
            var fsArea = NewSet(GeometryType.Polygon, epsgIn);
            foreach (var b in inn)
                fsArea.AddFeature(BoundaryPolygon(field, b, includeAtts));
            var rest = Layers(field, epsgIn, includeAtts);
            return (Empty(fsField), Empty(fsArea), rest.haExt, rest.haInt, rest.lines, rest.cab, rest.lab, rest.points);
        }

        /// <summary>
        /// As above, but field is one MultiPolygon set: each external boundary is a polygon with
        /// the internal boundaries inside it as holes and RATE = rate; with addInternals each
        /// internal boundary is also a polygon of its own with RATE = its own rate or 0. area is
        /// null.
        /// </summary>
        public static (Featureset field, Featureset area, Featureset haExt, Featureset haInt, List<Featureset> lines, Featureset cab, Featureset lab, Featureset points)
            ToFeatureset(this Field field, bool subtractInternals, bool addInternals, double? rate, int epsgIn, int epsgOut, bool includeAtts)
        {
            if (!subtractInternals)
                return field.ToFeatureset(epsgIn, epsgOut, includeAtts);
            var ext = field.Boundaries.Where(b => b.Type == Boundary.BoundaryType.External).ToList();
            var inn = field.Boundaries.Where(b => b.Type == Boundary.BoundaryType.Internal).ToList();
            var fsField = NewSet(GeometryType.MultiPolygon, epsgIn);
            // Each internal becomes a hole of the first external holding its first vertex.
            var polys = ext.CreateMultiPolygon(inn).Polygons;
            for (int i = 0; i < polys.Count; i++)
            {
                var one = new MultiPolygon { Attributes = Atts(field, ext[i].Name, "BEX", includeAtts) };
                one.Polygons.Add(polys[i]);
                one.Attributes.Add(new Attribute("RATE", rate ?? 0.0));
                fsField.AddFeature(one);
            }
            if (addInternals)
                foreach (var b in inn)
                {
                    var one = new MultiPolygon { Attributes = Atts(field, b.Name, "BIN", includeAtts) };
                    one.Polygons.Add(new Polygon { OuterRing = b.Points.ToList() });
                    one.Attributes.Add(new Attribute("RATE", b.Rate ?? 0.0));
                    fsField.AddFeature(one);
                }
            var rest = Layers(field, epsgIn, includeAtts);
            return (Empty(fsField), null, rest.haExt, rest.haInt, rest.lines, rest.cab, rest.lab, rest.points);
        }

        /// <summary>
        /// The polygons of the set cut into triangles (constrained Delaunay, holes kept out), each
        /// with the attributes of its polygon.
        /// </summary>
        public static Featureset TriangulateBoundary(this Featureset fs)
        {
            var result = new Featureset(GeometryType.Polygon) { EPSG = fs.EPSG, CoordinateType = fs.CoordinateType };
            var factory = new NtsGeom.GeometryFactory();
            foreach (Feature f in fs.Features)
            {
                IEnumerable<Polygon> polys = f is MultiPolygon mp ? mp.Polygons : f is Polygon p ? new[] { p } : new Polygon[0];
                foreach (var poly in polys)
                {
                    var g = factory.CreatePolygon(Ring(factory, poly.OuterRing), poly.InnerRings.Select(r => Ring(factory, r.Points)).ToArray());
                    var tris = NetTopologySuite.Triangulate.Polygon.ConstrainedDelaunayTriangulator.Triangulate(g);
                    for (int i = 0; i < tris.NumGeometries; i++)
                        result.AddFeature(new Polygon
                        {
                            OuterRing = tris.GetGeometryN(i).Coordinates.Select(c => new FieldData.Point(c.X, c.Y)).ToList(),
                            Attributes = f.Attributes.ToList()
                        });
                }
            }
            return result;
        }

        /// <summary>
        /// The features of the sets, one set per geometry type (in order of first appearance);
        /// with keepSets false the sets of one type are joined, with true each set is given back as
        /// it is.
        /// </summary>
        public static IEnumerable<Featureset> Merge(this List<Featureset> sets, bool keepSets)
        {
            if (keepSets)
                return sets.ToList();
            var result = new List<Featureset>();
            foreach (var group in sets.Where(s => s != null).GroupBy(s => s.GeometryType))
            {
                var first = group.First();
                var merged = new Featureset(first.GeometryType) { EPSG = first.EPSG, CoordinateType = first.CoordinateType };
                foreach (var s in group)
                    merged.Features.AddRange(s.Features);
                merged.Features.AddMissingFields();
                result.Add(merged);
            }
            return result;
        }

        static NtsGeom.LinearRing Ring(NtsGeom.GeometryFactory factory, List<FieldData.Point> pts)
        {
            var cs = pts.Select(p => new NtsGeom.Coordinate(p.X, p.Y)).ToList();
            if (!cs[0].Equals2D(cs[cs.Count - 1]))
                cs.Add(cs[0].Copy());
            return factory.CreateLinearRing(cs.ToArray());
        }

        static Featureset NewSet(GeometryType type, int epsg)
        {
            return new Featureset(type) { EPSG = epsg };
        }

        static Featureset Empty(Featureset fs)
        {
            return fs.Features.Count == 0 ? null : fs;
        }

        static List<Attribute> Atts(Field field, string name, string type, bool includeAtts, string group = "00")
        {
            var atts = new List<Attribute>
            {
                new Attribute("CLIENT", field.ClientName),
                new Attribute("FARM", field.FarmName),
                new Attribute("FIELD", field.FieldName),
                new Attribute("NAME", name ?? ""),
            };
            if (includeAtts)
            {
                atts.Add(new Attribute("TYPE", type));
                atts.Add(new Attribute("AGKID", Database.CreateAGKID(field.ClientName, field.FarmName, field.FieldName, group, type, name)));
            }
            return atts;
        }

        static Polygon BoundaryPolygon(Field field, Boundary b, bool includeAtts)
        {
            var type = b.Type == Boundary.BoundaryType.External ? "BEX" : "BIN";
            var pg = new Polygon { OuterRing = b.Points.ToList(), Attributes = Atts(field, b.Name, type, includeAtts) };
            if (includeAtts)
            {
                pg.Attributes.Add(new Attribute("AREA", b.Area));
                pg.Attributes.Add(new Attribute("PASSABLE", b.Passable ? "P" : "NP"));
                pg.Attributes.Add(new Attribute("RATE", b.Rate ?? 0.0));
            }
            return pg;
        }

        static (Featureset haExt, Featureset haInt, List<Featureset> lines, Featureset cab, Featureset lab, Featureset points) Layers(Field field, int epsg, bool includeAtts)
        {
            var haExt = NewSet(GeometryType.Line, epsg);
            var haInt = NewSet(GeometryType.Line, epsg);
            foreach (var h in field.Headlands)
            {
                bool external = h.Type == Boundary.BoundaryType.External;
                var line = new Line { Points = h.Points.ToList(), Attributes = Atts(field, h.Name, external ? "HBE" : "HBI", includeAtts) };
                if (includeAtts)
                {
                    line.Attributes.Add(new Attribute("OFFSET", h.Offset));
                    line.Attributes.Add(new Attribute("RATE", h.Rate ?? 0.0));
                }
                (external ? haExt : haInt).AddFeature(line);
            }

            var lines = new List<Featureset>();
            foreach (var group in field.Adaptives.GroupBy(a => a.Group ?? "00").OrderBy(g => g.Key))
            {
                var set = NewSet(GeometryType.Line, epsg);
                foreach (var a in group)
                {
                    var line = new Line { Points = a.Points.ToList(), Attributes = Atts(field, a.Name, "ADA", includeAtts, group.Key) };
                    if (includeAtts)
                        line.Attributes.Add(new Attribute("GROUP", group.Key));
                    set.AddFeature(line);
                }
                lines.Add(set);
            }

            var cab = NewSet(GeometryType.Line, epsg);
            foreach (var c in field.ABCurves)
            {
                var line = new Line { Points = c.Points.ToList(), Attributes = Atts(field, c.Name, "CAB", includeAtts) };
                if (includeAtts)
                {
                    line.Attributes.Add(new Attribute("HEADING", c.Heading));
                    line.Attributes.Add(new Attribute("LENGTH", c.Length));
                }
                cab.AddFeature(line);
            }

            var lab = NewSet(GeometryType.Line, epsg);
            foreach (var l in field.ABLines)
            {
                var line = new Line { Points = new List<FieldData.Point> { l.A, l.B }, Attributes = Atts(field, l.Name, "LAB", includeAtts) };
                if (includeAtts)
                {
                    line.Attributes.Add(new Attribute("HEADING", l.Heading));
                    line.Attributes.Add(new Attribute("LENGTH", l.Length));
                }
                lab.AddFeature(line);
            }

            var points = NewSet(GeometryType.Point, epsg);
            foreach (var f in field.Flags)
                points.AddFeature(new Point { point = f.Point, Attributes = Atts(field, f.Name, "FLG", includeAtts) });

            return (Empty(haExt), Empty(haInt), lines.Count == 0 ? null : lines, Empty(cab), Empty(lab), Empty(points));
        }
    }
}
