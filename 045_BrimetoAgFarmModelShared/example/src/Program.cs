/*
 * Builds two attributed square polygons and writes them through a builder that is disposed before
 * a reader reopens the same path. It then prints each record read back, calling GetValues after
 * each Read for the record just returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;
using Brimeto.Ag.FarmModel.Spatial;

// Writes a polygon shapefile (.shp/.shx/.dbf) of two zones with a name and a rate, then reads it back.
static class Program
{
    static int Main(string[] args)
    {
        // Anything but one argument, the output path, exits with code 2.
        if (args.Length != 1)
        {
            Console.Error.WriteLine("usage: ShapefileExample <out.shp>");
            return 2;
        }
        // The value dictionaries below use these column names as keys.
        var columns = new List<DBaseColumn>
        {
            new DBaseColumn("Zone", DBaseType.Character, 20, 0, 0),
            new DBaseColumn("Rate", DBaseType.Numeric, 15, 3, 0),
        };
        using (var builder = new ShapeFileBuilder(args[0], columns, ShapeType.Polygon))
        {
            builder.Write(Square(-47.90, -15.80), new Dictionary<string, object> { { "Zone", "High" }, { "Rate", 120.5 } });
            // Its longitude is 0.01 east of the first square, so the two squares share an edge.
            builder.Write(Square(-47.89, -15.80), new Dictionary<string, object> { { "Zone", "Low" }, { "Rate", 80.0 } });
        }
        Console.WriteLine("wrote " + args[0]);

        using (var reader = new ShapeFileReader(args[0]))
        {
            IGeometry geometry;
            while ((geometry = reader.Read()) != null)
            {
                var values = reader.GetValues();
                // The cast means polygons come back as MultiPolygon; [0][0] is the first ring of
                // the first polygon.
                var ring = ((MultiPolygon)geometry)[0][0];
                Console.WriteLine("{0}: rate {1}, {2} points from {3}", values["Zone"], values["Rate"], ring.Count, ring[0]);
            }
        }
        return 0;
    }

    // Clockwise, as shapefile outer rings are.
    static Polygon Square(double lon, double lat) => new Polygon
    {
        new Line
        {
            // For Square(-47.90, -15.80) the points run (-47.90,-15.80), (-47.90,-15.79),
            // (-47.89,-15.79), (-47.89,-15.80): north, east, then south.
            new Point { Longitude = lon, Latitude = lat }, new Point { Longitude = lon, Latitude = lat + 0.01 },
            new Point { Longitude = lon + 0.01, Latitude = lat + 0.01 }, new Point { Longitude = lon + 0.01, Latitude = lat }
        }
    };
}
