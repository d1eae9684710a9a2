/*
 * Runs a GeoJSON import. The constructor checks a license feature and records where and how to
 * write output. GeoJson_Converter parses a JSON string as a single feature or, failing that, as a
 * feature collection, then converts it through the GEOJSON_CORE extensions into featuresets that
 * are returned or also written as shapefiles. Each shapefile outcome is collected in
 * _filesConverted, _filesNotConverted and _exceptions, which keep growing across calls on the same
 * instance.
 */
using System;
using System.Collections.Generic;
using System.IO;

using GeoJSON.Net.Geometry;
using GeoJSON.Net.Feature;

using Newtonsoft.Json;

using Teltano.GeoAPI;
using Teltano.Shapefile;
using Teltano.Licensing;

using GEOJSON_CORE;

namespace Teltano.GeoJson
{
    public class GEOJSON_IMPORT
    {
        private string _outputPath;
        private OutputFormat _outputFormat;
        private string _baseName;
        /// <summary>
        /// Set once in the constructor; while false, GeoJson_Converter refuses every input.
        /// </summary>
        public bool authorized { get; private set; }


        /// <summary>
        /// Exceptions from failed saves and from the license check, in the order they occurred.
        /// </summary>
        public List<Exception> _exceptions = new List<Exception>();

        public enum OutputFormat
        {
            SHP, //Shapefile
            Teltano_Featureset
        }

        /// <summary>
        /// Paths read from ShapefileExtensions._file after each save attempt.
        /// </summary>
        public List<string> _filesConverted = new List<string>();
        public List<string> _filesNotConverted = new List<string>();

        public GEOJSON_IMPORT(string secret, string outputPath, OutputFormat outputFormat, string baseName = null)
        {
            LicenseProvider.Initialize(secret, "");
            // The check result is stored rather than thrown, so construction succeeds even without
            // the license.
            authorized = LicenseProvider.ValidateFeature("GEOJSON-IMP");

            _outputPath = outputPath;
            _outputFormat = outputFormat;
            _baseName = baseName;
        }

        private class TypedFeatureProps
        {
            [JsonProperty("name")]
            public string Name { get; set; }
            [JsonProperty("value")]
            public double Value { get; set; }
        }

        /// <summary>
        /// Returns false when unauthorized or when anything throws, and null when the JSON is
        /// neither a feature with geometry nor a collection with features. Otherwise it returns
        /// featuresets: in SHP mode a single feature returns the Featureset itself and a collection
        /// returns the list, while in Teltano_Featureset mode both return a List&lt;Featureset&gt;.
        /// </summary>
        public object GeoJson_Converter(string json)
        {
            try
            {
                if (!authorized)
                {
                    _filesNotConverted.Add("");
                    _exceptions.Add(LicenseProvider.exception);
                    return false;
                }

                // Sets Newtonsoft's process-wide default settings, so every later JsonConvert call
                // that passes no settings, including GeoJson_Deserialize, also uses this resolver.
                JsonConvert.DefaultSettings = () => new JsonSerializerSettings
                {
                    ContractResolver = new NeverRequiredContractResolver()
                };

                string useType = null;
                // Feature is tried first, and when the result has no Geometry the same text is
                // parsed again as a FeatureCollection; dynamic lets resultObj hold either result.
                dynamic resultObj = JsonConvert.DeserializeObject<GeoJSON.Net.Feature.Feature>(json);
                if (resultObj.Geometry != null)
                {
                    useType = "FEATURE";
                }
                else
                {
                    resultObj = JsonConvert.DeserializeObject<GeoJSON.Net.Feature.FeatureCollection>(json);
                    if (resultObj.Features != null)
                    {
                        useType = "COLLECTION";
                    }
                }


                switch (useType)
                {
                    case "FEATURE":
                        var resFeat = (GeoJSON.Net.Feature.Feature)resultObj;
                        var tecfeat = resFeat.ToFeatureset();

                        switch (_outputFormat)
                        {
                            case OutputFormat.SHP:
                                {
                                    // A baseName of "data/roads.geojson" gives "roads.shp", and a
                                    // null baseName gives just ".shp".
                                    string outputFileName = Path.GetFileNameWithoutExtension(_baseName) + ".shp";

                                    if (tecfeat.ToShapefile(_outputPath, outputFileName))
                                    {
                                        // Read immediately after the call, because the next
                                        // ToShapefile call overwrites the static field.
                                        _filesConverted.Add(ShapefileExtensions._file);
                                    }
                                    else
                                    {
                                        _filesNotConverted.Add(ShapefileExtensions._file);
                                        _exceptions.Add(ShapefileExtensions._exception);
                                    }
                                    resFeat = null;
                                    return tecfeat;
                                }
                            case OutputFormat.Teltano_Featureset:
                                return new List<Featureset> { tecfeat };
                            default:
                                return resFeat;
                        }
                    case "COLLECTION":
                        var resFeatCol = (GeoJSON.Net.Feature.FeatureCollection)resultObj;
                        var tec_featurecol = resFeatCol.ToFeatureset();

                        switch (_outputFormat)
                        {
                            case OutputFormat.SHP:
                                {
                                    int count = 1;
                                    foreach (var tecfeat2 in tec_featurecol)
                                    {
                                        string outputFileName = Path.GetFileNameWithoutExtension(_baseName) + ".shp";

                                        //Shapefile
                                        if (tec_featurecol.Count > 1)
                                        {
                                            // With two or more sets, each file gets a 1-based
                                            // suffix in group order, so a collection of points and
                                            // polygons with base name "roads" writes roads_1.shp
                                            // and roads_2.shp.
                                            outputFileName = Path.GetFileNameWithoutExtension(_baseName) + "_" + count.ToString() + ".shp";
                                        }
                                        count++;
                                        if (tecfeat2.ToShapefile(_outputPath, outputFileName))
                                        {
                                            _filesConverted.Add(ShapefileExtensions._file);
                                        }
                                        else
                                        {
                                            _filesNotConverted.Add(ShapefileExtensions._file);
                                            _exceptions.Add(ShapefileExtensions._exception);
                                        }
                                    }
                                    return tec_featurecol;
                                }
                            case OutputFormat.Teltano_Featureset:
                                return tec_featurecol;
                            default:
                                return tec_featurecol;
                        }
                    default:
                        return null;
                }
            }
            catch (Exception e)
            {
                // Any exception yields false and is not added to _exceptions.
                return false;
            }
        }

        public T GeoJson_Deserialize<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }


    }

    /// <summary>
    /// Lets deserialization proceed when properties marked as required are missing from the JSON.
    /// </summary>
    internal class NeverRequiredContractResolver : Newtonsoft.Json.Serialization.DefaultContractResolver
    {
        protected override Newtonsoft.Json.Serialization.JsonProperty CreateProperty(System.Reflection.MemberInfo member, MemberSerialization memberSerialization)
        {
            var property = base.CreateProperty(member, memberSerialization);
            // Required.Default makes each property optional, so a missing member is left at its
            // default instead of raising an error.
            property.Required = Required.Default;
            return property;
        }
    }
}
