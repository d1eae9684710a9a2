/*
 * Json.NET shapes for guidance lines: the paged list response, the internal body sent to create
 * one, and the resource as the service returns it.
 */
namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;

    public class GuidanceLines
    {
        [JsonProperty("result")]
        public List<GuidanceLine> Result { get; set; }

        [JsonProperty("bookmark")]
        public Bookmark Bookmark { get; set; }
    }

    /// <summary>
    /// Geometry is typed LineString, so serializing it writes the full coordinate list of
    /// positions.
    /// </summary>
    internal class GuidanceLinePost
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("fieldId")]
        public string FieldId { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("infillId")]
        public string InfillId { get; set; }

        /// <summary>
        /// Json.NET's default settings still write numberOfSwaths as null when it is unset.
        /// </summary>
        [JsonProperty("numberOfSwaths")]
        public int? NumberOfSwaths { get; set; }

        [JsonProperty("origin")]
        public Point Origin { get; set; }

        [JsonProperty("geometry")]
        public LineString Geometry { get; set; }
    }

    /// <summary>
    /// A guidance line as the service returns it: the fields of GuidanceLinePost that are read, plus the
    /// resource's own state. Geometry is parsed again by its type (LineString).
    /// </summary>
    public class GuidanceLine
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("isRetired")]
        public bool IsRetired { get; set; }

        [JsonProperty("modifiedAt")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty("fieldId")]
        public string FieldId { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("numberOfSwaths")]
        public int? NumberOfSwaths { get; set; }

        /// <summary>
        /// Typed as Point, so its coordinates survive deserialization, unlike Geometry below.
        /// </summary>
        [JsonProperty("origin")]
        public Point Origin { get; set; }

        /// <summary>
        /// Only the type string, such as "LineString", is kept on this object; its coordinate
        /// arrays are dropped.
        /// </summary>
        [JsonProperty("geometry")]
        public Geometry Geometry { get; set; }
    }}
