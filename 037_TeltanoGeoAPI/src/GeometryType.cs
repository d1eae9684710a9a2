namespace Teltano.GeoAPI
{
    public enum GeometryType
    {
        Unknown = 0,
        Point = 1,
        // Other spellings callers use, one meaning each; the order keeps Mono's ToString() on
        // the first names.
        LineString = 2,
        Line = 2,
        Polygon = 3,
        MultiPolygon = 4,
        Points = Point,
        Multipolygon = MultiPolygon,
        wkbMultiPolygon = MultiPolygon
    }
}
