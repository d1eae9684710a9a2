/*
 * Loads an Esri shapefile with the NetTopologySuite Esri reader and turns it into a GeoAPI
 * Featureset, optionally reprojected. The two public readers share one path and differ only in the
 * geometry builder mode passed to Read. Read drops null and empty records, picks one geometry type
 * for the whole set, copies each record's attributes, and splits each geometry into features
 * through Parts, ToPolygons and the point converters P and L. Reprojection happens at the end, on
 * the finished set. ReadSHPFirstCoordinate opens the file separately and stops at the first usable
 * shape.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri.Shapefiles.Readers;
using Teltano.GeoAPI;

namespace Teltano.Shapefile
{
    /// <summary>
    /// Reads an Esri shapefile into a Featureset in epsgIn, converted to epsgOut.
    /// </summary>
    public static class Reader
    {
        /// <summary>
        /// Invalid shapes are mended by the reader (rings closed, parts sorted into shells and holes).
        /// </summary>
        public static Featureset ReadSHP(string path, bool readAttributes, bool convertInnerRingsRate, int epsgIn, int epsgOut)
        {
            return Read(path, readAttributes, convertInnerRingsRate, epsgIn, epsgOut, GeometryBuilderMode.FixInvalidShapes);
        }

        /// <summary>
        /// Shapes are taken as the file holds them.
        /// </summary>
        public static Featureset ReadSHPNoAutoFix(string path, bool readAttributes, bool convertInnerRingsRate, int epsgIn, int epsgOut)
        {
            return Read(path, readAttributes, convertInnerRingsRate, epsgIn, epsgOut, GeometryBuilderMode.IgnoreInvalidShapes);
        }

        /// <summary>
        /// {x, y} of the first vertex of the first shape; an empty list when there is none.
        /// </summary>
        public static List<double> ReadSHPFirstCoordinate(string path)
        {
            // The list stays empty when every record is deleted, null or empty.
            var result = new List<double>();
            using (var r = NetTopologySuite.IO.Esri.Shapefile.OpenRead(path))
            {
                while (r.Read(out bool deleted))
                {
                    if (deleted || r.Geometry == null || r.Geometry.IsEmpty)
                        continue;
                    // Only X and Y are returned; any Z value of the vertex is dropped.
                    var c = r.Geometry.Coordinates[0];
                    result.Add(c.X);
                    result.Add(c.Y);
                    break;
                }
            }
            return result;
        }

        static Featureset Read(string path, bool readAttributes, bool convertInnerRingsRate, int epsgIn, int epsgOut, GeometryBuilderMode mode)
        {
            var options = new ShapefileReaderOptions { GeometryBuilderMode = mode };
            var read = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(path, options)
                .Where(f => f.Geometry != null && !f.Geometry.IsEmpty).ToList();

            // The type is chosen once for all records, and the order of the checks matters.
            // Example: two polygons and one two-part multipolygon fail the point, line and
            // single-part tests, so the whole set becomes MultiPolygon. An empty file stays
            // Unknown.
            GeometryType type = GeometryType.Unknown;
            var geoms = read.Select(f => f.Geometry).ToList();
            if (geoms.Count > 0)
            {
                if (geoms.All(g => g is NetTopologySuite.Geometries.Point || g is MultiPoint))
                    type = GeometryType.Point;
                else if (geoms.All(g => g is LineString || g is MultiLineString))
                    type = GeometryType.Line;
                else if (geoms.All(g => g.NumGeometries == 1))
                    type = GeometryType.Polygon;
                else
                    type = GeometryType.MultiPolygon;
            }
            // A single vertex with a real Z anywhere in the file marks the whole set as
            // Geographic_3D.
            bool z = geoms.Any(g => g.Coordinates.Any(c => !double.IsNaN(c.Z)));
            // EPSG is set to the input code here; Reproject below is what changes the coordinates.
            var fs = new Featureset(type)
            {
                EPSG = epsgIn,
                CoordinateType = z ? Featureset.Coordinate_Type.Geographic_3D : Featureset.Coordinate_Type.Geographic
            };

            foreach (var f in read)
            {
                // The attribute list is built once per record and copied with ToList for each
                // feature, so features made from one record do not share a list.
                var atts = new List<GeoAPI.Attribute>();
                if (readAttributes && f.Attributes != null)
                    foreach (var n in f.Attributes.GetNames())
                        atts.Add(new GeoAPI.Attribute(n, f.Attributes[n]));

                // Multi-points and multi-lines give one feature per part; a polygon geometry comes
                // back whole.
                foreach (var part in Parts(f.Geometry, type))
                {
                    switch (type)
                    {
                        case GeometryType.Point:
                            // part.Coordinate is the single coordinate of the point part.
                            fs.AddFeature(new GeoAPI.Point { point = P(part.Coordinate), Attributes = atts.ToList() });
                            break;
                        case GeometryType.Line:
                            fs.AddFeature(new Line { Points = L(part.Coordinates), Attributes = atts.ToList() });
                            break;
                        case GeometryType.Polygon:
                            // GetGeometryN(0) returns a Polygon itself, or the only part of a
                            // one-part MultiPolygon; both count as Polygon in the type check.
                            foreach (var pg in ToPolygons((NetTopologySuite.Geometries.Polygon)part.GetGeometryN(0), convertInnerRingsRate, atts))
                                fs.AddFeature(pg);
                            break;
                        case GeometryType.MultiPolygon:
                            // The first polygon from ToPolygons (the shell with its holes) goes
                            // into the record's MultiPolygon. Any hole copies go into separate
                            // one-polygon features that are added after it. Example: two parts
                            // with one hole each, with the rate option on, give 1 + 2 = 3
                            // features.
                            var mp = new GeoAPI.MultiPolygon { Attributes = atts.ToList() };
                            var extra = new List<Feature>();
                            foreach (NetTopologySuite.Geometries.Polygon p in Polygons(part))
                            {
                                var pgs = ToPolygons(p, convertInnerRingsRate, atts);
                                mp.Polygons.Add(pgs[0]);
                                foreach (var hole in pgs.Skip(1))
                                {
                                    var m = new GeoAPI.MultiPolygon { Attributes = hole.Attributes };
                                    m.Polygons.Add(hole);
                                    extra.Add(m);
                                }
                            }
                            fs.AddFeature(mp);
                            extra.ForEach(fs.AddFeature);
                            break;
                    }
                }
            }

            // Reprojects only when both codes are positive and differ, and the set is not empty.
            // With epsgOut 0 or the same code as epsgIn, the set keeps the input coordinates.
            if (epsgIn > 0 && epsgOut > 0 && epsgIn != epsgOut && fs.Features.Count > 0)
                fs = fs.Reproject(epsgIn, epsgOut);
            return fs;
        }

        /// <summary>
        /// For a MultiPolygon set every record is kept whole, and a MultiPolygon is never split, so
        /// its parts stay together.
        /// </summary>
        static IEnumerable<Geometry> Parts(Geometry g, GeometryType type)
        {
            // Multi-points and multi-lines give one feature per part; polygons stay whole.
            if (type != GeometryType.MultiPolygon && g is GeometryCollection gc && !(g is NetTopologySuite.Geometries.MultiPolygon))
                for (int i = 0; i < gc.NumGeometries; i++)
                    yield return gc.GetGeometryN(i);
            else
                yield return g;
        }

        /// <summary>
        /// A plain Polygon has one geometry, so it comes back as itself.
        /// </summary>
        static IEnumerable<Geometry> Polygons(Geometry g)
        {
            for (int i = 0; i < g.NumGeometries; i++)
                yield return g.GetGeometryN(i);
        }

        /// <summary>
        /// The polygon with its holes; with convertInnerRingsRate each hole is given again as a
        /// polygon of its own, with the attributes of the outer one and its numbers (the rate) at 0.
        /// </summary>
        static List<GeoAPI.Polygon> ToPolygons(NetTopologySuite.Geometries.Polygon p, bool convertInnerRingsRate, List<GeoAPI.Attribute> atts)
        {
            var result = new List<GeoAPI.Polygon>();
            // Ring coordinates are taken as stored, including the closing vertex.
            var pg = new GeoAPI.Polygon { OuterRing = L(p.ExteriorRing.Coordinates), Attributes = atts.ToList() };
            foreach (var hole in p.InteriorRings)
                pg.InnerRings.Add(new Ring { Points = L(hole.Coordinates) });
            result.Add(pg);
            if (convertInnerRingsRate)
                foreach (var hole in p.InteriorRings)
                    result.Add(new GeoAPI.Polygon
                    {
                        OuterRing = L(hole.Coordinates),
                        Attributes = atts.Select(a => IsNumber(a.Value) ? new GeoAPI.Attribute(a.Name, 0.0) : a).ToList()
                    });
            return result;
        }

        static bool IsNumber(object v)
        {
            // Only these six boxed types count as numbers; byte, unsigned types and numeric
            // strings keep their value.
            return v is double || v is float || v is decimal || v is int || v is long || v is short;
        }

        static FieldData.Point P(Coordinate c)
        {
            // NaN Z means the shapefile point is 2D, so a 2D point is made.
            return double.IsNaN(c.Z) ? new FieldData.Point(c.X, c.Y) : new FieldData.Point(c.X, c.Y, c.Z);
        }

        static List<FieldData.Point> L(Coordinate[] cs)
        {
            return cs.Select(P).ToList();
        }
    }
}
