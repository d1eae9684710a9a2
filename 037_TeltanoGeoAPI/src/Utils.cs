namespace Teltano.GeoAPI
{
    public static class Utils
    {
        const double MB = 1024.0 * 1024.0;

        /// <summary>
        /// Estimated size in MB of the .shp and .shx of count features holding vertices vertices in
        /// all (one part each), by the shapefile record layout.
        /// </summary>
        public static double ShapefileSize(int count, int vertices, GeometryType type)
        {
            if (count <= 0)
                return 0;
            double shp = 100, shx = 100 + 8.0 * count;
            if (type == GeometryType.Point)
                shp += count * (8 + 20.0);
            else
                shp += count * (8 + 44 + 4.0) + 16.0 * vertices;
            return (shp + shx) / MB;
        }

        /// <summary>
        /// Estimated size in MB of polygon, line and point shapefiles together (polygons and lines
        /// with their vertex totals, hybrid items counted as points).
        /// </summary>
        public static double ShapefileSize(int polygons, int polygonVertices, int lines, int lineVertices, int hybrid)
        {
            return ShapefileSize(polygons, polygonVertices, GeometryType.Polygon)
                + ShapefileSize(lines, lineVertices, GeometryType.Line)
                + ShapefileSize(hybrid, hybrid, GeometryType.Point);
        }
    }
}
