namespace Teltano.GeoAPI
{
    public enum GeometryType
    {
        Unknown,
        Point,
        Line,
        Polygon,
        MultiPolygon,
        // Other spellings callers use, one meaning each.
        Points = Point,
        LineString = Line,
        Multipolygon = MultiPolygon,
        wkbMultiPolygon = MultiPolygon
    }
}
