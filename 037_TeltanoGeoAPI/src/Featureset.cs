using System.Collections.Generic;

namespace Teltano.GeoAPI
{
    /// <summary>
    /// A set of features of one geometry type in one coordinate system (EPSG code).
    /// Features is dynamic so that callers take a Point, Line, Polygon or MultiPolygon out of it
    /// without a cast.
    /// </summary>
    public class Featureset
    {
        public enum Coordinate_Type
        {
            Geographic,
            Geographic_3D,
            GEO = Geographic
        }

        public Featureset(GeometryType geometryType)
        {
            GeometryType = geometryType;
        }

        public List<dynamic> Features { get; } = new List<dynamic>();
        public GeometryType GeometryType { get; set; }
        public int EPSG { get; set; }
        public Coordinate_Type CoordinateType { get; set; }

        public void AddFeature(Feature feature)
        {
            Features.Add(feature);
        }

        public Feature GetFeature(int index)
        {
            return (Feature)Features[index];
        }
    }
}
