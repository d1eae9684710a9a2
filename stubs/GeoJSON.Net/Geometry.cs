// Stands in for GeoJSON.Net.Geometry: positions and the geometry classes, read by GeometryConverter.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Newtonsoft.Json;

namespace GeoJSON.Net.Geometry
{
    public interface IPosition
    {
        double? Altitude { get; }
        double Latitude { get; }
        double Longitude { get; }
    }

    public class Position : IPosition
    {
        public Position(double latitude, double longitude, double? altitude = null)
        {
            Latitude = latitude;
            Longitude = longitude;
            Altitude = altitude;
        }

        public double? Altitude { get; }
        public double Latitude { get; }
        public double Longitude { get; }
    }

    [JsonConverter(typeof(GeometryConverter))]
    public interface IGeometryObject
    {
        GeoJSONObjectType Type { get; }
    }

    public class Point : IGeometryObject
    {
        public Point(IPosition coordinates) { Coordinates = coordinates; }
        public GeoJSONObjectType Type => GeoJSONObjectType.Point;
        public IPosition Coordinates { get; }
    }

    public class MultiPoint : IGeometryObject
    {
        public MultiPoint(IEnumerable<Point> points) { Coordinates = new ReadOnlyCollection<Point>(points.ToList()); }
        public GeoJSONObjectType Type => GeoJSONObjectType.MultiPoint;
        public ReadOnlyCollection<Point> Coordinates { get; }
    }

    public class LineString : IGeometryObject
    {
        /// <summary>
        /// The number of positions is not checked here, while GeoJSON.Net's LineString throws when
        /// given fewer than two.
        /// </summary>
        public LineString(IEnumerable<IPosition> positions) { Coordinates = new ReadOnlyCollection<IPosition>(positions.ToList()); }
        public GeoJSONObjectType Type => GeoJSONObjectType.LineString;
        public ReadOnlyCollection<IPosition> Coordinates { get; }
    }

    public class MultiLineString : IGeometryObject
    {
        public MultiLineString(IEnumerable<LineString> lines) { Coordinates = new ReadOnlyCollection<LineString>(lines.ToList()); }
        public GeoJSONObjectType Type => GeoJSONObjectType.MultiLineString;
        public ReadOnlyCollection<LineString> Coordinates { get; }
    }

    public class Polygon : IGeometryObject
    {
        /// <summary>
        /// Rings are taken as they are here, whereas GeoJSON.Net's Polygon throws unless every ring
        /// is closed and has at least four positions.
        /// </summary>
        public Polygon(IEnumerable<LineString> rings) { Coordinates = new ReadOnlyCollection<LineString>(rings.ToList()); }
        public GeoJSONObjectType Type => GeoJSONObjectType.Polygon;
        public ReadOnlyCollection<LineString> Coordinates { get; }
    }

    public class MultiPolygon : IGeometryObject
    {
        public MultiPolygon(IEnumerable<Polygon> polygons) { Coordinates = new ReadOnlyCollection<Polygon>(polygons.ToList()); }
        public GeoJSONObjectType Type => GeoJSONObjectType.MultiPolygon;
        public ReadOnlyCollection<Polygon> Coordinates { get; }
    }
}
