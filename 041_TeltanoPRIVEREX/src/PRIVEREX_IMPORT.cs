/*
 * Repairs a shapefile from the equipment so DotSpatial can read its features, and writes the
 * result into a destination folder without overwriting existing files. PriverexFix first tries to
 * read the features directly. If that throws, it rebuilds each shape from the segment start points
 * of its parts as a MultiPolygon and reuses the original attribute table. _fileConverted and
 * _exception report the outcome to the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DotSpatial.Data;
using DotSpatial.Topology;
using System.IO;
using Teltano.Licensing;

namespace Teltano.PRIVEREX
{
    public class PRIVEREX_IMPORT
    {
        /// <summary>
        /// Null until a call fails; afterwards it holds the most recent failure.
        /// </summary>
        public Exception _exception;



        public bool authorized { get; private set; } = false;

        /// <summary>
        /// After a call, holds the written file path on success or the input path on failure.
        /// </summary>
        public string _fileConverted = "";
        private string _folderDest = "";


        /// <summary>
        /// The license is checked once here; PriverexFix throws the provider's exception when the
        /// import feature is not granted.
        /// </summary>
        public PRIVEREX_IMPORT(string secret, string folderDest)
        {
            LicenseProvider.Initialize(secret, "");
            authorized = LicenseProvider.ValidateFeature("PRIVEREX-IMP");

            _folderDest = folderDest;
        }

        /// <summary>
        /// Converte shape do equipamento para o padrao DotSpatial
        /// </summary>
        /// <param name="shapefile"></param>
        /// <returns></returns>
        public bool PriverexFix(string shapefile)
        {
            IFeatureSet readShape = null;
            IFeatureSet writeShape = null;
            try
            {

                if (!authorized)
                    throw LicenseProvider.exception;

                var invalidShape = false;

                readShape = FeatureSet.Open(shapefile);

                // Reading Features.Count is the validity probe: if DotSpatial cannot build
                // features from the file it throws here, and the shapes are then rebuilt from the
                // raw shape indices.
                try
                { var a = readShape.Features.Count; }
                catch (Exception)
                { invalidShape = true; }

                if (invalidShape)
                {
                    try
                    {
                        writeShape = new FeatureSet(readShape.FeatureType);
                        writeShape.CoordinateType = readShape.CoordinateType;
                        writeShape.CopyTableSchema(readShape);



                        foreach (var shape in readShape.ShapeIndices)
                        {
                            var _listPolys = new List<Polygon>();
                            Polygon subPolys;

                            // Each part becomes one polygon ring made from the first point of each
                            // segment. A part is left out if its start index is negative, if it
                            // has three or fewer segments, or if reading it throws.
                            foreach (var parts in shape.Parts)
                            {
                                try
                                {
                                    if (parts.StartIndex >=0)
                                    { 
                                    var a = parts.Segments?.Count() > 2; 
                                    if(a)
                                    {
                                            var _lPoints = new List<Coordinate>();
                                            foreach (var segment in parts.Segments)
                                            {
                                                _lPoints.Add(new Coordinate(segment.P1.X, segment.P1.Y));
                                            }

                                            subPolys = new Polygon(_lPoints);
                                            _listPolys.Add(subPolys);
                                    }
                                }
                                }
                                catch (Exception)
                                { }
                            }

                            MultiPolygon polyM;
                            // Each shape index becomes one MultiPolygon feature, even when none of
                            // its parts was usable, so the output has one feature per shape index.
                            polyM = new MultiPolygon(_listPolys.ToArray());

                            writeShape.Features.Add(polyM);
                        }
                        writeShape.DataTable = readShape.DataTable;
                    }
                    catch (Exception ex)
                    {
                        throw ex;
                    }
                }
                else
                    writeShape = readShape;
                try
                {
                    if (writeShape.Features.Count > 0)
                    {
                        // The output keeps the input's base name, and a counter is appended while
                        // that name is taken: with "a.shp" and "a1.shp" present, the file is saved
                        // as "a2.shp".
                        _fileConverted = Path.Combine(_folderDest, Path.GetFileNameWithoutExtension(shapefile) + ".shp");

                        var iCount = 1;
                        while (File.Exists(_fileConverted))
                        {
                            _fileConverted = Path.Combine(_folderDest, Path.GetFileNameWithoutExtension(shapefile) + iCount.ToString() + ".shp");
                            iCount++;
                        }

                        writeShape.Projection = readShape.Projection;
                        writeShape.SaveAs(_fileConverted, true);
                    }
                    else
                        throw new Exception("Empty File");
                }
                catch (Exception ex)
                {
                    throw ex;
                }

                readShape = null;
                writeShape = null;

                return true;
            }
            catch (Exception ex)
            {
                readShape = null;
                writeShape = null;
                // On failure the input path is placed in _fileConverted in place of a converted
                // file.
                _fileConverted = shapefile;
                _exception = ex;

                return false;
            }
        }



    }
}
