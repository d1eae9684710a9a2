// Stands in for GeoJSON.Net.Feature: a feature (geometry + properties) and a feature collection.
using System.Collections.Generic;
using GeoJSON.Net.Geometry;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace GeoJSON.Net.Feature
{
    public class Feature
    {
        private IDictionary<string, object> _properties = new Dictionary<string, object>();

        [JsonProperty("type")]
        [JsonConverter(typeof(StringEnumConverter))]
        public GeoJSONObjectType Type { get; set; } = GeoJSONObjectType.Feature;

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("geometry")]
        public IGeometryObject Geometry { get; set; }

        [JsonProperty("properties")]
        public IDictionary<string, object> Properties
        {
            get { return _properties; }
            set { _properties = value ?? new Dictionary<string, object>(); }
        }
    }

    public class FeatureCollection
    {
        [JsonProperty("type")]
        [JsonConverter(typeof(StringEnumConverter))]
        public GeoJSONObjectType Type { get; set; } = GeoJSONObjectType.FeatureCollection;

        /// <summary>
        /// Features stays null here until it is set or read from JSON, while GeoJSON.Net's
        /// parameterless FeatureCollection starts with an empty list.
        /// </summary>
        [JsonProperty("features")]
        public List<Feature> Features { get; set; }
    }
}
