/*
 * Opens a shapefile and writes a copy to a destination folder, under a file name that avoids
 * existing files, once the feature check made in the constructor has passed. If the opened set's
 * features cannot be read, line or polygon geometry is rebuilt from the raw shape indices and the
 * source attribute table is attached. Other geometry types get no features and so fail as empty.
 * Every failure, including a refused feature, ends in the outer catch, which returns false and
 * keeps the error in _exception. Success returns true with the written path in _fileConverted.
 */
using System;
using System.IO;
using System.Linq;
using DotSpatial.Data;
using DotSpatial.Topology;
using Teltano.Licensing;

namespace Teltano.WELBEBEX
{
    public class WELBEBEX_IMPORT
    {
        /// <summary>
        /// Set once by the constructor; WelbebexFix checks it before touching any file.
        /// </summary>
        public bool authorized { get; private set; }
        public Exception _exception;
        /// <summary>
        /// After a call this holds the written path on success, or the input path on failure.
        /// </summary>
        public String _fileConverted = "";
        private string _folderDest = "";


        /// <summary>
        /// The licence is checked once here; WelbebexFix refuses to run when the feature is not
        /// granted.
        /// </summary>
        public WELBEBEX_IMPORT(string secret, string folderDest)
        {
            LicenseProvider.Initialize(secret, "");
            authorized = LicenseProvider.ValidateFeature("WELBEBEX-IMP");
            _folderDest = folderDest;
        }


        public bool WelbebexFix(string shapefile)
        {

            IFeatureSet fsSource = null;
            IFeatureSet fsDest = null;

            try
            {
                // LicenseProvider.exception is thrown here only to reach the outer catch, so an
                // unauthorized call returns false rather than propagating.
                if (!authorized)
                    throw LicenseProvider.exception;

                bool newFS = false;

                fsSource = FeatureSet.Open(shapefile);
                try
                {
                    // Reading Features.Count is only a probe: if it throws, the geometry is
                    // rebuilt below from ShapeIndices instead of being saved as opened.
                    int x = fsSource.Features.Count;
                }
                catch (Exception)
                {
                    newFS = true;
                }


                if (newFS == true)
                {
                    try
                    {
                        fsDest = new FeatureSet(fsSource.FeatureType);
                        fsDest.CoordinateType = fsSource.CoordinateType;
                        // Copying the schema first lets the source DataTable be attached after the
                        // features are added.
                        fsDest.CopyTableSchema(fsSource);


                        #region FeatureType
                        switch (fsSource.FeatureType)
                        {
                            case DotSpatial.Topology.FeatureType.Line:
                                {
                                    var isLine = true;
                                    // More shape indices than attribute rows means all parts are
                                    // merged into one MultiLineString feature, for example 5
                                    // shapes with 3 rows. Otherwise each part becomes its own
                                    // LineString feature.
                                    if (fsSource.ShapeIndices.Count > fsSource.DataTable.Rows.Count)
                                    {
                                        isLine = true;
                                    }
                                    else
                                    {
                                        isLine = false;
                                    }

                                    var points = new System.Collections.Generic.List<LineString>();

                                    foreach (var shape in fsSource.ShapeIndices)
                                    {
                                        foreach (var part in shape.Parts)
                                        {
                                            try
                                            {
                                                // A part that fails this test or throws while being
                                                // read is skipped, so the output may hold fewer
                                                // lines than the source.
                                                if (part.StartIndex >= 0 && part.Segments?.Count() >= 1)// se não for válido o objeto está corrompido
                                                {

                                                    var parts = new System.Collections.Generic.List<DotSpatial.Topology.Coordinate>();
                                                    foreach (var spoint in part.Segments)
                                                    {
                                                        // Only X and Y are kept, taken from each segment's
                                                        // start point.
                                                        parts.Add(new DotSpatial.Topology.Coordinate(spoint.P1.X, spoint.P1.Y));
                                                    }
                                                    Segment seg = part.Segments.Last();
                                                    // The end of the last segment closes the path, so n
                                                    // segments give n+1 coordinates, for example 3
                                                    // segments give 4.
                                                    parts.Add(new DotSpatial.Topology.Coordinate(seg.P2.X, seg.P2.Y));
                                                    var line = new DotSpatial.Topology.LineString(parts);

                                                    points.Add(line);

                                                    if (isLine == false)
                                                    {
                                                        fsDest.Features.Add(line);
                                                    }
                                                }

                                            }
                                            catch (Exception)
                                            {

                                            }

                                        }
                                    }

                                    if (isLine == true)
                                    {
                                        var multipoint = new MultiLineString(points.ToArray());
                                        fsDest.Features.Add(multipoint);
                                    }

                                }
                                break;
                            case DotSpatial.Topology.FeatureType.Polygon:
                                {
                                    // Each shape yields one MultiPolygon feature built from those
                                    // of its parts that have more than two segments. A shape whose
                                    // parts all fail still adds an empty MultiPolygon.
                                    foreach (var shape in fsSource.ShapeIndices)
                                    {
                                        var polys = new System.Collections.Generic.List<Polygon>();
                                        foreach (var part in shape.Parts)
                                        {
                                            try
                                            {
                                                if (part.StartIndex >= 0 && part.Segments?.Count() > 2)// se não for válido o objeto está corrompido
                                                {
                                                    var parts = new System.Collections.Generic.List<DotSpatial.Topology.Coordinate>();
                                                    foreach (var spoint in part.Segments)
                                                    {
                                                        // Each segment's start point becomes a vertex of the
                                                        // ring.
                                                        parts.Add(new DotSpatial.Topology.Coordinate(spoint.P1.X, spoint.P1.Y));
                                                    }
                                                    Polygon poly = new Polygon(parts);
                                                    polys.Add(poly);
                                                }
                                            }
                                            catch (Exception)
                                            {
                                            }


                                        }
                                        var geometria = new MultiPolygon(polys.ToArray());
                                        fsDest.Features.Add(geometria);
                                    }
                                }
                                break;
                            default:
                                break;
                        }
                        #endregion

                        // The attribute table is assigned after the geometry, so row order must
                        // match the feature order built above.
                        fsDest.DataTable = fsSource.DataTable;
                    }
                    catch (Exception ex0)
                    {
                        throw ex0;
                    }
                }
                else
                {
                    // Readable features are saved as opened, with no rebuild.
                    fsDest = fsSource;
                }

                try
                {
                    // Zero features, for example from an unsupported geometry type, raise "Empty
                    // File", which ends in the failure path.
                    if (fsDest.Features.Count > 0)
                    {
                        // The name is tried as-is, then with 1, 2 and so on appended. If roads.shp
                        // and roads1.shp exist, roads2.shp is written.
                        _fileConverted = System.IO.Path.Combine(_folderDest, Path.GetFileNameWithoutExtension(shapefile) + ".shp");
                        int i = 1;
                        while (System.IO.File.Exists(_fileConverted))
                        {
                            _fileConverted = System.IO.Path.Combine(_folderDest, Path.GetFileNameWithoutExtension(shapefile) + i + ".shp");
                            i++;
                        }
                        // The projection is copied just before saving, so a rebuilt set carries
                        // the source projection.
                        fsDest.Projection = fsSource.Projection;
                        fsDest.SaveAs(_fileConverted, true);
                    }
                    else
                    {
                        throw new Exception("Empty File");
                    }
                }
                catch (Exception ex)
                {
                    throw ex;
                }

                fsSource = null;
                fsDest = null;

                return true;

            }
            catch (Exception ex3)
            {
                // The failure path puts the input path in _fileConverted and stores the exception
                // for the caller to read after false is returned.
                fsSource = null;
                fsDest = null;
                _fileConverted = shapefile;
                _exception = ex3;
                return false;
            }
        }


    }
}
