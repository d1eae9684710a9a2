/*
 * Converts GeoJSON.Net features and feature collections into Teltano featuresets, and writes a
 * featureset out as a shapefile. ToFeatureset maps each GeoJSON geometry type through GetGeoType
 * and builds Teltano geometries with To_Teltano_Feature, which turns positions into points with
 * ToPoint. A set is marked 3D when the converted coordinates carry altitude. ToShapefile is a
 * separate step: it picks a default file name from the set's geometry type, saves, and reports the
 * outcome through a bool plus the static fields _file and _exception. The caller must read those
 * fields right after the call, before any other call to ToShapefile.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Teltano.GeoAPI;
using Teltano.Shapefile;
using Teltano.FieldData;

namespace GEOJSON_CORE
{
    /// <summary>
    /// Shapefile writer whose result details live in static fields, so every call shares them and
    /// each call overwrites the values left by the one before.
    /// </summary>
    public static class ShapefileExtensions
    {
        /// <summary>
        /// Full path of the shapefile a call was about to write. It is set only after a file name
        /// has been settled, so a call that returns false before that point leaves the previous
        /// path in place.
        /// </summary>
        public static string _file;

        /// <summary>
        /// Exception caught by the most recent failed save; a successful call does not clear it.
        /// </summary>
        public static Exception _exception;

        /// <summary>
        /// Returns false without writing when the set is null or empty, when no file name can be
        /// chosen, or when any step throws. It returns true once SaveAsSHP completes.
        /// outputFileName is joined to outputPath with Path.Combine, and the default names already
        /// include the .shp extension.
        /// </summary>
        public static bool ToShapefile(this Featureset fs, string outputPath, string outputFileName = null)
        {
            try
            {
                if (fs == null || fs.Features == null || fs.Features.Count == 0) return false;

                if (string.IsNullOrEmpty(outputFileName))
                {
                    // Unknown, which GetGeoType gives for MultiPoint and MultiLineString, matches
                    // no case, so the name stays empty and the next check returns false.
                    switch (fs.GeometryType)
                    {
                        case GeometryType.Point:
                            {
                                outputFileName = @"POINTS.shp";
                                break;
                            }
                        case GeometryType.Line:
                            {
                                outputFileName = @"LINES.shp";
                                break;
                            }
                        case GeometryType.Polygon:
                        case GeometryType.MultiPolygon:
                            {
                                outputFileName = @"POLYGONS.shp";
                                break;
                            }
                    }
                }

                if (string.IsNullOrEmpty(outputFileName)) return false;

                // Stored in _file before saving, so a caller reading _file after a failed save
                // still learns which path was attempted.
                string _fileName = _file = System.IO.Path.Combine(outputPath, outputFileName);

                fs.Features.AddMissingFields();

                Writer.SaveAsSHP(fs, _fileName, 4326);
            }
            catch (Exception ex)
            {
                // Kept for the caller, which reads it together with _file after a false return.
                _exception = ex;
                return false;
            }

            return true;
        }
    }

    public static class TeltanoExtensions
    {
        /// <summary>
        /// Passes longitude then latitude, and passes the altitude only when it is present. A
        /// position with longitude -46.6, latitude -23.5 and no altitude becomes a two-coordinate
        /// point (-46.6, -23.5).
        /// </summary>
        public static Teltano.FieldData.Point ToPoint(this GeoJSON.Net.Geometry.IPosition json_point)
        {
            Teltano.FieldData.Point tec_point = new Teltano.FieldData.Point();

            if (!json_point.Altitude.HasValue)
            {
                tec_point = new Teltano.FieldData.Point(json_point.Longitude, json_point.Latitude);
            }
            else
            {
                tec_point = new Teltano.FieldData.Point(json_point.Longitude, json_point.Latitude, json_point.Altitude);
            }

            return tec_point;
        }

        /// <summary>
        /// Converts positions in their original order, one point each; an empty collection gives an
        /// empty list.
        /// </summary>
        public static List<Teltano.FieldData.Point> ToPoint(this System.Collections.ObjectModel.ReadOnlyCollection<GeoJSON.Net.Geometry.IPosition> json_points)
        {
            List<Teltano.FieldData.Point> tec_points = new List<Teltano.FieldData.Point>();

            foreach (var ponto in json_points)
            {
                tec_points.Add(ponto.ToPoint());
            }

            return tec_points;
        }

        /// <summary>
        /// Maps one GeoJSON feature to a Teltano feature and its properties to string attributes.
        /// is2D is set from the first position only and is true when that position has no altitude.
        /// Returns null for a null feature and for MultiPoint, MultiLineString or any other
        /// unhandled geometry; in those cases is2D stays false.
        /// </summary>
        public static Teltano.GeoAPI.Feature To_Teltano_Feature(this GeoJSON.Net.Feature.Feature geo_feature, out bool is2D)
        {
            is2D = false;
            if (geo_feature == null) return null;
            List<Teltano.FieldData.Point> Tec_Points = new List<Teltano.FieldData.Point>();
            // geo_feature.Geometry is dereferenced here, so a feature whose geometry is null
            // throws instead of returning null.
            switch (geo_feature.Geometry.Type)
            {
                case GeoJSON.Net.GeoJSONObjectType.Point:
                    Teltano.GeoAPI.Point tecPoint = new Teltano.GeoAPI.Point();
                    var geoPoint = ((GeoJSON.Net.Geometry.Point)geo_feature.Geometry);
                    is2D = geoPoint.Coordinates.Altitude.HasValue ? false : true;
                    tecPoint.point = geoPoint.Coordinates.ToPoint();
                    if (geo_feature.Properties.Any())
                    {
                        foreach (var item in geo_feature.Properties)
                        {
                            // A null property value becomes an empty string, and any other value
                            // keeps its ToString text, so a property n with value 5 gives
                            // Attribute("n", "5").
                            tecPoint.Attributes.Add(new Teltano.GeoAPI.Attribute(item.Key, item.Value?.ToString() == null ? "" : item.Value?.ToString()));
                        }
                    }
                    return tecPoint;
                // MultiPoint has no conversion; the break falls through to the final return null.
                case GeoJSON.Net.GeoJSONObjectType.MultiPoint:
                    break;
                case GeoJSON.Net.GeoJSONObjectType.LineString:
                    {
                        var tecLine = new Line();
                        var geoLine = (GeoJSON.Net.Geometry.LineString)geo_feature.Geometry;
                        // Only the first vertex decides is2D, so a line whose first vertex has an
                        // altitude counts as 3D whatever the other vertices carry.
                        is2D = geoLine.Coordinates[0].Altitude.HasValue ? false : true;
                        tecLine.Points = geoLine.Coordinates.ToPoint();
                        if (geo_feature.Properties.Any())
                        {
                            foreach (var prop in geo_feature.Properties)
                            {
                                tecLine.Attributes.Add(new Teltano.GeoAPI.Attribute(prop.Key, prop.Value?.ToString() == null ? "" : prop.Value?.ToString()));
                            }
                        }
                        return tecLine;
                    }
                case GeoJSON.Net.GeoJSONObjectType.MultiLineString:
                    break;
                case GeoJSON.Net.GeoJSONObjectType.Polygon:
                    {
                        // A single Polygon is wrapped as a MultiPolygon with one member. This
                        // matches GetGeoType, which maps Polygon to MultiPolygon so both kinds can
                        // share one featureset.
                        MultiPolygon Tec_MultiPolygon = new MultiPolygon();
                        var geoPoly = (GeoJSON.Net.Geometry.Polygon)geo_feature.Geometry;
                        is2D = geoPoly.Coordinates[0].Coordinates[0].Altitude.HasValue ? false : true;
                        Teltano.GeoAPI.Polygon Tec_Polygon = new Teltano.GeoAPI.Polygon();
                        // Ring 0 becomes the outer ring and every later ring becomes an inner
                        // ring; a polygon with three rings gives one outer ring and two inner
                        // rings.
                        for (int i = 0; i < geoPoly.Coordinates.Count; i++)
                        {
                            // ToPoint builds a new list for each ring, so reassigning Tec_Points
                            // leaves the rings already stored unchanged.
                            Tec_Points = geoPoly.Coordinates[i].Coordinates.ToPoint();
                            if (i == 0)
                            {
                                Tec_Polygon.OuterRing = Tec_Points;
                            }
                            else
                            {
                                Ring Tec_Ring = new Ring();
                                Tec_Ring.Points = Tec_Points;
                                Tec_Polygon.InnerRings.Add(Tec_Ring);
                            }
                        }
                        Tec_MultiPolygon.Polygons.Add(Tec_Polygon);
                        if (geo_feature.Properties.Any())
                        {
                            foreach (var prop in geo_feature.Properties)
                            {
                                Tec_MultiPolygon.Attributes.Add(new Teltano.GeoAPI.Attribute(prop.Key, prop.Value?.ToString() == null ? "" : prop.Value?.ToString()));
                            }
                        }
                        return Tec_MultiPolygon;
                    }
                case GeoJSON.Net.GeoJSONObjectType.MultiPolygon:
                    {
                        MultiPolygon Tec_MultiPolygon = new MultiPolygon();
                        var geo_mpolygon = (GeoJSON.Net.Geometry.MultiPolygon)geo_feature.Geometry;
                        // is2D comes from the first position of the first ring of the first
                        // polygon.
                        is2D = geo_mpolygon.Coordinates[0].Coordinates[0].Coordinates[0].Altitude.HasValue ? false : true;
                        // Each member polygon is converted with the same ring rule as the single
                        // Polygon case, and all attributes go on the one MultiPolygon.
                        for (int j = 0; j < geo_mpolygon.Coordinates.Count; j++)
                        {
                            Teltano.GeoAPI.Polygon Tec_Polygon = new Teltano.GeoAPI.Polygon();
                            for (int i = 0; i < geo_mpolygon.Coordinates[j].Coordinates.Count; i++)
                            {
                                Tec_Points = geo_mpolygon.Coordinates[j].Coordinates[i].Coordinates.ToPoint();
                                if (i == 0)
                                {
                                    Tec_Polygon.OuterRing = Tec_Points;
                                }
                                else
                                {
                                    Ring Tec_Ring = new Ring();
                                    Tec_Ring.Points = Tec_Points;
                                    Tec_Polygon.InnerRings.Add(Tec_Ring);
                                }
                            }
                            Tec_MultiPolygon.Polygons.Add(Tec_Polygon);
                        }

                        if (geo_feature.Properties.Any())
                        {
                            foreach (var prop in geo_feature.Properties)
                            {
                                Tec_MultiPolygon.Attributes.Add(new Teltano.GeoAPI.Attribute(prop.Key, prop.Value?.ToString() == null ? "" : prop.Value?.ToString()));
                            }
                        }
                        return Tec_MultiPolygon;
                    }
                default:
                    return null;
            }
            // Reached only through the MultiPoint and MultiLineString breaks.
            return null;
        }


        /// <summary>
        /// Wraps one feature in a featureset typed by GetGeoType. The set starts as Geographic and
        /// switches to Geographic_3D when the converted feature had altitude. For a MultiPoint
        /// feature the set is typed Unknown and stays empty, and because is2d is left false it is
        /// still marked 3D.
        /// </summary>
        public static Featureset ToFeatureset(this GeoJSON.Net.Feature.Feature ft)
        {
            Featureset tec_featureSet = new Featureset(ft.Geometry.Type.GetGeoType());
            tec_featureSet.CoordinateType = Featureset.Coordinate_Type.Geographic;

            bool is2d = false;

            Teltano.GeoAPI.Feature tec_feature = ft.To_Teltano_Feature(out is2d);
            if (tec_feature != null)
            {
                tec_featureSet.AddFeature(tec_feature);
            }

            if (!is2d)
            {
                tec_featureSet.CoordinateType = Featureset.Coordinate_Type.Geographic_3D;
            }

            return tec_featureSet;
        }

        /// <summary>
        /// Groups features by their mapped geometry type, so a mixed collection gives one set per
        /// type in order of first appearance.
        /// </summary>
        public static List<Featureset> ToFeatureset(this GeoJSON.Net.Feature.FeatureCollection ft_col)
        {
            List<Featureset> lstFeatures = new List<Featureset>();

            // Polygon and MultiPolygon share one group because both map to MultiPolygon.
            var group_of_features = ft_col.Features.GroupBy(x => x.Geometry.Type.GetGeoType()).ToList();

            // Each group yields one featureset, even a group whose features all convert to null. A
            // MultiPoint group, for example, gives an empty set typed Unknown, and ToShapefile
            // later returns false for it.
            foreach (var featureGroup in group_of_features)
            {
                var features = featureGroup.ToList();

                // The first feature's mapped type equals the group key, so it sets the type of the
                // whole set.
                Featureset tec_featureSet = new Featureset(features[0].Geometry.Type.GetGeoType());

                tec_featureSet.CoordinateType = Featureset.Coordinate_Type.Geographic;

                bool is2d = false;

                foreach (var ft in features)
                {
                    // is2d is overwritten on each pass, so after the loop it reflects only the
                    // last feature in the group.
                    Teltano.GeoAPI.Feature tec_feature = ft.To_Teltano_Feature(out is2d);
                    if (tec_feature != null)
                    {
                        tec_featureSet.AddFeature(tec_feature);
                    }
                }

                // Added before the 3D switch; the list still shows the switch because the same
                // object is changed afterwards.
                lstFeatures.Add(tec_featureSet);

                if (!is2d)
                {
                    tec_featureSet.CoordinateType = Featureset.Coordinate_Type.Geographic_3D;
                }
            }

            return lstFeatures;
        }

        /// <summary>
        /// Maps GeoJSON geometry types onto the Teltano types this converter can build. Both
        /// Polygon and MultiPolygon give MultiPolygon, while MultiPoint, MultiLineString and every
        /// other type give Unknown.
        /// </summary>
        public static GeometryType GetGeoType(this GeoJSON.Net.GeoJSONObjectType geometryType)
        {
            var tec_Geometry_Type = GeometryType.Unknown;

            switch (geometryType)
            {
                case GeoJSON.Net.GeoJSONObjectType.Point:
                    {
                        tec_Geometry_Type = GeometryType.Point;
                        break;
                    }
                case GeoJSON.Net.GeoJSONObjectType.MultiPoint:
                    break;
                case GeoJSON.Net.GeoJSONObjectType.LineString:
                    {
                        tec_Geometry_Type = GeometryType.Line;
                        break;
                    }
                case GeoJSON.Net.GeoJSONObjectType.MultiLineString:
                    break;
                case GeoJSON.Net.GeoJSONObjectType.Polygon:
                    {
                        tec_Geometry_Type = GeometryType.MultiPolygon;
                        break;
                    }
                case GeoJSON.Net.GeoJSONObjectType.MultiPolygon:
                    {
                        tec_Geometry_Type = GeometryType.MultiPolygon;
                        break;
                    }
                default:
                    break;
            }
            return tec_Geometry_Type;
        }
    }
}
