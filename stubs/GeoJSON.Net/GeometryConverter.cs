// Stands in for GeoJSON.Net's geometry converter: builds the geometry class that "type" names
// from the "coordinates" arrays ([longitude, latitude, altitude?] per position).
using System;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace GeoJSON.Net.Geometry
{
    public class GeometryConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return typeof(IGeometryObject).IsAssignableFrom(objectType);
        }

        /// <summary>
        /// Writing is switched off here, whereas GeoJSON.Net's GeometryConverter also writes
        /// geometries out as JSON.
        /// </summary>
        public override bool CanWrite => false;

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (reader.TokenType == JsonToken.Null)
                return null;
            var obj = JObject.Load(reader);
            var type = (GeoJSONObjectType)Enum.Parse(typeof(GeoJSONObjectType), (string)obj["type"], true);
            var c = obj["coordinates"] as JArray;
            switch (type)
            {
                case GeoJSONObjectType.Point: return new Point(Pos(c));
                case GeoJSONObjectType.MultiPoint: return new MultiPoint(c.Select(p => new Point(Pos((JArray)p))));
                case GeoJSONObjectType.LineString: return Line(c);
                case GeoJSONObjectType.MultiLineString: return new MultiLineString(c.Select(l => Line((JArray)l)));
                case GeoJSONObjectType.Polygon: return Poly(c);
                case GeoJSONObjectType.MultiPolygon: return new MultiPolygon(c.Select(p => Poly((JArray)p)));
                // A GeometryCollection ends up here and throws, though GeoJSON.Net's converter
                // reads it.
                default: throw new JsonSerializationException("Unsupported geometry type " + type);
            }
        }

        static IPosition Pos(JArray a)
        {
            return new Position((double)a[1], (double)a[0], a.Count > 2 ? (double?)a[2] : null);
        }

        static LineString Line(JArray a)
        {
            return new LineString(a.Select(p => Pos((JArray)p)));
        }

        static Polygon Poly(JArray a)
        {
            return new Polygon(a.Select(r => Line((JArray)r)));
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }
    }
}
