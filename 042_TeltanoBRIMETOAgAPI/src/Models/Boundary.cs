/*
 * Json.NET shapes for API resources. Each list type pairs a result array with a Bookmark, the
 * internal *Post classes are request bodies, and Geometry turns GeoJSON-style geometry into a
 * concrete class chosen by its type string.
 */
namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Sent back beside every list result; moreResults is typed as a string, so Json.NET converts a
    /// boolean or number into text.
    /// </summary>
    public class Bookmark
    {
        [JsonProperty("token")]
        public string Token { get; set; }

        [JsonProperty("moreResults")]
        public string moreResults { get; set; }
    }

    /// <summary>
    /// Geometry is declared as the base class, so default deserialization fills only its type and
    /// drops the coordinates; the coordinate classes come from Geometry.GetCoordinates.
    /// </summary>
    public class Boundary
    {
        [JsonProperty("links")]
        public List<Link> Links { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("isRetired")]
        public bool IsRetired { get; set; }

        /// <summary>
        /// Non-nullable: a missing member leaves DateTime.MinValue.
        /// </summary>
        [JsonProperty("modifiedAt")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty("fieldId")]
        public string FieldId { get; set; }

        [JsonProperty("geometry")]
        public Geometry Geometry { get; set; }
    }

    public class Boundaries
    {
        [JsonProperty("result")]
        public List<Boundary> Result { get; set; }

        [JsonProperty("bookmark")]
        public Bookmark Bookmark { get; set; }
    }

    public class Clients
    {
        [JsonProperty("result")]
        public List<Client> Result { get; set; }

        [JsonProperty("bookmark")]
        public Bookmark Bookmark { get; set; }
    }

    /// <summary>
    /// Request body for creating a client; the JsonProperty name, not the property's casing, sets
    /// the JSON member.
    /// </summary>
    internal class ClientPost
    {
        [JsonProperty("name")]
        public string name { get; set; }
    }

    public class CropZone
    {
        [JsonProperty("links")]
        public List<Link> Links { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("fieldId")]
        public string FieldId { get; set; }

        [JsonProperty("fieldName")]
        public string FieldName { get; set; }

        [JsonProperty("area")]
        public double Area { get; set; }

        [JsonProperty("cropSeasonId")]
        public string CropSeasonId { get; set; }

        [JsonProperty("color")]
        public string Color { get; set; }

        [JsonProperty("isIrrigated")]
        public bool IsIrrigated { get; set; }

        [JsonProperty("isPerennial")]
        public bool IsPerennial { get; set; }

        [JsonProperty("isFinalSeason")]
        public bool IsFinalSeason { get; set; }

        /// <summary>
        /// Nullable so that a JSON null is accepted, whereas a null for the int CropYear would make
        /// Json.NET throw.
        /// </summary>
        [JsonProperty("seasonNumber")]
        public int? SeasonNumber { get; set; }

        [JsonProperty("cropYear")]
        public int CropYear { get; set; }

        [JsonProperty("modifiedAt")]
        public DateTime ModifiedAt { get; set; }
    }

    public class CropZones
    {
        [JsonProperty("result")]
        public List<CropZone> Result { get; set; }

        [JsonProperty("bookmark")]
        public Bookmark Bookmark { get; set; }
    }

    public class Farm
    {
        [JsonProperty("links")]
        public List<Link> Links { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("isRetired")]
        public bool IsRetired { get; set; }

        [JsonProperty("modifiedAt")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty("clientId")]
        public string ClientId { get; set; }

        /// <summary>
        /// Maps JSON "client" to ClientName, a property name that differs from the member.
        /// </summary>
        [JsonProperty("client")]
        public string ClientName { get; set; }

        [JsonProperty("fieldIds")]
        public string[] FieldIds { get; set; }
    }

    public class Farms
    {
        [JsonProperty("result")]
        public List<Farm> Result { get; set; }

        [JsonProperty("bookmark")]
        public Bookmark Bookmark { get; set; }
    }

    internal class FarmPost
    {
        [JsonProperty("name")]
        public string name { get; set; }

        [JsonProperty("clientId")]
        public string clientId { get; set; }
    }

    public class Field
    {
        [JsonProperty("links")]
        public List<Link> Links { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("isRetired")]
        public bool IsRetired { get; set; }

        [JsonProperty("modifiedAt")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty("farmId")]
        public string FarmId { get; set; }

        /// <summary>
        /// Maps JSON "farm" to FarmName.
        /// </summary>
        [JsonProperty("farm")]
        public string FarmName { get; set; }

        [JsonProperty("area")]
        public double Area { get; set; }

        [JsonProperty("origin")]
        public string Origin { get; set; }
    }

    public class Fields
    {
        [JsonProperty("result")]
        public List<Field> Result { get; set; }

        [JsonProperty("bookmark")]
        public Bookmark Bookmark { get; set; }
    }

    internal class FieldPost
    {
        [JsonProperty("name")]
        public string name { get; set; }

        [JsonProperty("farmId")]
        public string farmId { get; set; }

        [JsonProperty("area")]
        public double area { get; set; }
    }

    public class File
    {
        [JsonProperty("links")]
        public List<Link> Links { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("type")]
        public FileDataType Type { get; set; }

        [JsonProperty("deviceId")]
        public string DeviceId { get; set; }

        /// <summary>
        /// Declared as long so that sizes beyond the int range still fit.
        /// </summary>
        [JsonProperty("size")]
        public long Size { get; set; }

        [JsonProperty("modifiedAt")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty("temporaryAccessUri")]
        public string TemporaryAccessUri { get; set; }

        [JsonProperty("status")]
        public FileStatusType Status { get; set; }

        [JsonProperty("errorCodes")]
        public List<string> ErrorCodes { get; set; }

        [JsonProperty("fileId")]
        public string FileId { get; set; }
    }

    public class Files
    {
        [JsonProperty("result")]
        public List<File> Result { get; set; }

        [JsonProperty("bookmark")]
        public Bookmark Bookmark { get; set; }
    }

    /// <summary>
    /// Base for the geometry classes, holding only the GeoJSON "type"; each subclass adds
    /// coordinates nested one level deeper than the previous one.
    /// </summary>
    public class Geometry
    {
        [JsonProperty("type")]
        public string Type { get; set; }

        /// <summary>
        /// Expects an object with a "geometry" member and uses the type argument to choose the
        /// class. Example: {"geometry":{"type":"Point","coordinates":[10.5,-5.2]}} with "Point"
        /// gives a Point whose coordinates are [10.5, -5.2]. An unmatched or differently cased
        /// type, or a JSON null, returns null.
        /// </summary>
        internal static Geometry GetCoordinates(string jsonContent, string type)
        {
            Serializer serializer = new Serializer();
            switch (type)
            {
                case "Point":
                    var point = serializer.Deserialize<PointGeom>(jsonContent);
                    return point?.Geometry;

                case "LineString":
                    var lineString = serializer.Deserialize<LineStringGeom>(jsonContent);
                    return lineString?.Geometry;

                case "Polygon":
                    var polygon = serializer.Deserialize<PolygonGeom>(jsonContent);
                    return polygon?.Geometry;

                case "MultiPolygon":
                    var multi_ = serializer.Deserialize<MultiPolygonGeom>(jsonContent);
                    return multi_?.Geometry;

                default: return null;
            }
        }
        /// <summary>
        /// Expects the geometry object itself, with no wrapper, and returns it as object for the
        /// caller to cast. Example: {"type":"LineString","coordinates":[[0,0],[1,1]]} gives a
        /// LineString with two positions.
        /// </summary>
        internal static object GetCoordinates2(string jsonContent, string type)
        {
            Serializer serializer = new Serializer();
            switch (type)
            {
                case "Point":
                    return serializer.Deserialize<Point>(jsonContent);

                case "LineString":
                    return serializer.Deserialize<LineString>(jsonContent);

                case "Polygon":
                    return serializer.Deserialize<Polygon>(jsonContent);

                case "MultiPolygon":
                    return serializer.Deserialize<MultiPolygon>(jsonContent);

                default: return null;
            }
        }
    }

    /// <summary>
    /// A single position, [x, y] in GeoJSON order.
    /// </summary>
    public class Point : Geometry
    {
        [JsonProperty("coordinates")]
        public List<double> Coordinates { get; set; }
    }

    /// <summary>
    /// An ordered list of positions.
    /// </summary>
    public class LineString : Geometry
    {
        [JsonProperty("coordinates")]
        public List<List<double>> Coordinates { get; set; }
    }
    /// <summary>
    /// A list of rings, each a list of positions; in GeoJSON the first ring is the outer boundary.
    /// </summary>
    public class Polygon : Geometry
    {
        [JsonProperty("coordinates")]
        public List<List<List<double>>> Coordinates { get; set; }
    }
    /// <summary>
    /// The wrapper classes let GetCoordinates read the geometry nested under "geometry"; Json.NET
    /// ignores the other members by default.
    /// </summary>
    internal class PointGeom
    {
        [JsonProperty("geometry")]
        public Point Geometry { get; set; }
    }

    internal class LineStringGeom
    {
        [JsonProperty("geometry")]
        public LineString Geometry { get; set; }
    }
    internal class PolygonGeom
    {
        [JsonProperty("geometry")]
        public Polygon Geometry { get; set; }
    }
    internal class MultiPolygonGeom
    {
        [JsonProperty("geometry")]
        public MultiPolygon Geometry { get; set; }
    }
}
