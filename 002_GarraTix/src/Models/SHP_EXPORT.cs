/*
 * Turns a field, or a list of ready-made featuresets, into shapefiles on disk using the settings
 * captured by the constructor. For a field, the field is first converted into several featuresets
 * (boundary, area, external and internal lines, grouped lines, CAB and LAB paths, points). The
 * selected brand and split options then choose a subfolder and a file-name prefix. Each non-null
 * featureset is written with Writer.SaveAsSHP in the output EPSG. The boolean returned is the
 * outcome of the last write performed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Teltano.GeoAPI;
using Teltano.Shapefile;
using Teltano.IO;
using static Teltano.GeoAPI.FeaturesetExtensions;
using Attribute = Teltano.GeoAPI.Attribute;
using Teltano.Utils;

namespace GarraTix.Models
{
    /// <summary>
    /// Holds one export configuration; every field is set by the constructor and read by the
    /// ExportSHP overloads, so one instance applies the same folder, projection and brand rules to
    /// every call.
    /// </summary>
    internal class SHP_EXPORT
    {
        /// <summary>
        /// Root output folder; every save path begins here.
        /// </summary>
        string selectedFolder = string.Empty;
        /// <summary>
        /// EPSG code of the input coordinates, passed to ToFeatureset; both codes default to 4326
        /// until the constructor replaces them.
        /// </summary>
        int EPSG_IN = 4326;
        /// <summary>
        /// EPSG code every featureset is written in, passed both to ToFeatureset and to each
        /// SaveAsSHP call.
        /// </summary>
        int EPSG_OUT = 4326;
        bool includeAttributes = true;
        /// <summary>
        /// Only read by the brand switch's default case, to choose nested Client/Farm/Field folders
        /// over a '#'-joined file-name prefix.
        /// </summary>
        bool folderSplit = false;
        /// <summary>
        /// When true, each grouped line featureset gets its own file instead of being merged into
        /// one LineFeature.shp.
        /// </summary>
        bool groupSplit = false;
        Brands.Name selectedBrand;
        internal bool subtractInternals;
        /// <summary>
        /// Passed to ToFeatureset only on the subtractInternals path, together with rate.
        /// </summary>
        internal bool addInternals;
        internal double? rate = 0.0;
        /// <summary>
        /// Copies every argument into the matching field without validation; a null folder or name
        /// only surfaces later, when Path.Combine builds the save paths.
        /// </summary>
        public SHP_EXPORT(string folder, int EPSG_IN, int EPSG_OUT, Brands.Name brand, bool splitInSubFolders = false,
            bool splitGroups = false, bool includeAttributes = true, bool subtractInternals = false, bool addInternals = false, double? rate = 0.0)
        {
            this.selectedFolder = folder;
            this.EPSG_IN = EPSG_IN;
            this.EPSG_OUT = EPSG_OUT;
            this.selectedBrand = brand;
            this.folderSplit = splitInSubFolders;
            this.groupSplit = splitGroups;
            this.includeAttributes = includeAttributes;
            this.subtractInternals = subtractInternals;
            this.addInternals = addInternals;
            this.rate = rate;
        }
        /// <summary>
        /// Converts the field once, then saves each produced featureset under a brand-dependent
        /// path; a null featureset is skipped, and each save overwrites result.
        /// </summary>
        internal bool ExportSHP(Teltano.FieldData.Field field)
        {
            bool result = false;

            Featureset shpField = null;
            Featureset shpAreaFeature = null;
            Featureset shpHAExternalLine = null;
            Featureset shpHAInternalLine = null;
            List<Featureset> shpLineFeatures = null;
            Featureset shpCABLinePath = null;
            Featureset shpLABLinePath = null;
            Featureset shpPointFeature = null;

            // The subtractInternals flag selects the ToFeatureset overload and, further down,
            // whether the boundary goes to Boundary.shp plus AreaFeature.shp or to
            // Multipolygon.shp alone.
            if (!subtractInternals)
            {
                (shpField,
                 shpAreaFeature, shpHAExternalLine,
                 shpHAInternalLine, shpLineFeatures,
                 shpCABLinePath, shpLABLinePath,
                 (
                    shpPointFeature
                    )) = field.ToFeatureset(EPSG_IN, EPSG_OUT,includeAttributes);
            }
            else
            {
                (shpField,
                 shpAreaFeature, shpHAExternalLine,
                 shpHAInternalLine, shpLineFeatures,
                 shpCABLinePath, shpLABLinePath,
                 (
                    shpPointFeature
                    )) = field.ToFeatureset(this.subtractInternals,this.addInternals,this.rate,
                    EPSG_IN, EPSG_OUT, includeAttributes);
            }

            // Despite its name, updatedFolder is a prefix glued to the front of each file name,
            // not a directory; it stays empty for brands whose case does not set it.
            string updatedFolder = string.Empty;
            string subFolderPlot = string.Empty;

            // With count at 1 the body runs once, with i equal to 1.
            int count = 1;
            for (int i = 1; i <= count; i++)
            {
                switch (selectedBrand)
                {
                    case Brands.Name.AGRES:
                        // Path.Combine with a single segment returns it as is; for this brand,
                        // client "A", farm "B" and field "C" give the path
                        // selectedFolder\GUIAS\A#B#C#Boundary.shp.
                        subFolderPlot = Path.Combine("GUIAS");
                        updatedFolder =
                            Path.Combine(field.ClientName + "#" + field.FarmName + "#" + field.FieldName + "#");
                        break;
                    case Brands.Name.DJI:
                        // This case leaves updatedFolder empty, so files keep plain names such as
                        // Boundary.shp inside DJI\ShapeFile.
                        subFolderPlot = Path.Combine("DJI", "ShapeFile");
                        break;
                    case Brands.Name.RAVEN:
                        // Client, farm and field become nested folders here, so no file-name
                        // prefix is needed.
                        subFolderPlot = Path.Combine("Raven", "GFF", field.ClientName, field.FarmName, field.FieldName);
                        break;
                    case Brands.Name.PRIVEREX:
                        subFolderPlot = Path.Combine("Dados", "Talhoes", field.FieldName);
                        break;
                    default:
                        // Without folderSplit, subFolderPlot stays empty, which Path.Combine
                        // skips, so files land directly in selectedFolder with an "A#B#C#" style
                        // prefix.
                        if (folderSplit)
                        {
                            subFolderPlot = Path.Combine(field.ClientName, field.FarmName, field.FieldName);
                        }
                        else
                        {
                            updatedFolder =
                                field.ClientName + "#" + field.FarmName + "#" + field.FieldName + "#";
                        }
                        break;
                }


                //save plot
                string savePath;
                if (!subtractInternals)
                {
                    // The boundary save runs before the other saves; if a later featureset is
                    // non-null, its result replaces this one.
                    if (shpField != null)
                    {
                        savePath = Path.Combine(this.selectedFolder, subFolderPlot,
                        updatedFolder + "Boundary.shp");
                        result = Writer.SaveAsSHP(shpField, savePath, EPSG_OUT);
                    }

                    //save plot type featureSet
                    if (shpAreaFeature != null)
                    {
                        string savePath2 = string.Empty;

                        if (i != 3)
                        {
                            savePath2 = Path.Combine(selectedFolder, subFolderPlot,
                                updatedFolder + "AreaFeature.shp");
                        }
                        else//Reference maps
                        {
                            shpAreaFeature = shpAreaFeature.TriangulateBoundary();
                            savePath2 = Path.Combine(
                                selectedFolder,
                                subFolderPlot,
                                "ReferenceMaps",
                                updatedFolder + "AreaFeature.shp");
                        }
                         // The area feature is saved to AreaFeature.shp in the brand subfolder,
                         // following the boundary.
                         result = Writer.SaveAsSHP(shpAreaFeature, savePath2, EPSG_OUT);
                    }
                }
                else
                {
                    // With internals subtracted, the field featureset is written as
                    // Multipolygon.shp, and the area feature is not saved.
                    if (shpField != null)
                    {
                        string savePath2 = Path.Combine(this.selectedFolder, subFolderPlot,
                        updatedFolder + "Multipolygon.shp");
                        result = Writer.SaveAsSHP(shpField, savePath2, EPSG_OUT);
                    }
                }


                //save plot type HAExternalLine Type 
                if (shpHAExternalLine != null)
                {
                    string savePath3 = Path.Combine(this.selectedFolder, subFolderPlot,
                        updatedFolder + "HEX.shp");
                    result = Writer.SaveAsSHP(shpHAExternalLine, savePath3, EPSG_OUT);
                }

                //save plot type HAInternalLine type
                if (shpHAInternalLine != null)
                {
                    string savePath4 = Path.Combine(this.selectedFolder, subFolderPlot,
                        updatedFolder + "HIN.shp");
                    result = Writer.SaveAsSHP(shpHAInternalLine, savePath4, EPSG_OUT);
                }



                //save plot type featureSet
                if (shpLineFeatures != null)
                {
                    // Merge(false) combines the list into featuresets and only the first is
                    // written, giving a single LineFeature.shp for all groups.
                    if (!groupSplit)
                    {
                        string savePath6 = string.Empty;

                        if (i != 3)
                        {
                            savePath6 = Path.Combine(selectedFolder, subFolderPlot,
                           updatedFolder + "LineFeature.shp");
                        }
                        else
                        {
                            savePath6 = Path.Combine(selectedFolder, subFolderPlot, "multilines",
                           updatedFolder + "LineFeature.shp");
                        }

                        result = Writer.SaveAsSHP(shpLineFeatures.Merge(false).FirstOrDefault(), savePath6, EPSG_OUT);                        
                    }
                    else
                    {

                        for (int z = 0; z < shpLineFeatures.Count; z++)
                        {
                            Featureset shpLineFeature = shpLineFeatures[z];

                            // Default names are G1, G2, and so on by list position; a non-empty
                            // NAME attribute on the group's first feature replaces it.
                            string name = "G" + (z + 1);
                            Attribute attr = ((Line)shpLineFeature.GetFeature(0)).GetAttribute("NAME");
                            if (!string.IsNullOrEmpty(attr?.Value.ToString()))
                            {
                                name = attr.Value.ToString();
                            }

                            // The name becomes part of a file name, so characters the file system
                            // rejects are removed before the path is built.
                            name = IO.RemoveInvalidFilenameChars(name);


                            //Save features
                            var spath6 = Path.Combine(selectedFolder, subFolderPlot,
                            updatedFolder + name + ".shp");
                            if (selectedBrand != Brands.Name.FJDYNAMICS)
                                result = Writer.SaveAsSHP(shpLineFeature, spath6, EPSG_OUT);
                            else
                            {
                                // MultiLS is a static flag on Writer, so it is switched on only
                                // for this brand's save and set back to false right after, leaving
                                // other saves unaffected.
                                Writer.MultiLS = true;
                                result = Writer.SaveAsSHP(shpLineFeature, spath6, EPSG_OUT);
                                Writer.MultiLS = false;
                            }
                        }
                    }
                }

                //save plot CAB
                if (shpCABLinePath != null)
                {
                    // For these two brands each CAB line is written to its own file; other brands
                    // write the whole featureset as CAB.shp.
                    if (selectedBrand == Brands.Name.RAVEN || selectedBrand == Brands.Name.FJDYNAMICS)
                    {
                        // nameList lives across the loop and is passed by ref, so
                        // GenerateSequenceName sees the names already produced for this
                        // featureset; a fresh list is made per featureset.
                        List<string> nameList = new List<string>();
                        foreach (Line cab in shpCABLinePath.Features)
                        {
                            // The layer name comes from the fourth attribute; a missing attribute
                            // or value becomes an empty string rather than null.
                            string layerName = cab.Attributes[3]?.Value?.ToString() ?? "";
                            layerName = layerName.GenerateSequenceName("CAB", ref nameList);
                            string savePath8 = string.Empty;

                            if (selectedBrand == Brands.Name.RAVEN)
                            {
                                // Only this brand puts the per-line files in an abLines subfolder;
                                // the other per-line brand writes them next to the rest.
                                savePath8 = Path.Combine(selectedFolder, subFolderPlot, "abLines",
                           updatedFolder + "CAB" + " - " + layerName + ".shp");
                            }
                            else
                            {
                               savePath8 = Path.Combine(selectedFolder, subFolderPlot,
                           updatedFolder + "CAB" + " - " + layerName + ".shp");
                            }

                            // Each line is wrapped in a new single-feature Line featureset that
                            // keeps the source EPSG, so SaveAsSHP can reproject it the same way as
                            // the full set.
                            Featureset layer = new Featureset(GeometryType.Line) {EPSG = shpCABLinePath.EPSG};
                            layer.Features.Add(cab);
                            result = Writer.SaveAsSHP(layer, savePath8, EPSG_OUT);
                        }
                    }
                    else
                    {
                        var savePath8 = Path.Combine(selectedFolder, subFolderPlot,
                       updatedFolder + "CAB" + ".shp");
                        result = Writer.SaveAsSHP(shpCABLinePath, savePath8, EPSG_OUT);
                    }
                }

                //save plot LAB
                if (shpLABLinePath != null)
                {
                    // LAB lines follow the same per-line rules as CAB, with "LAB" as the sequence
                    // and file-name prefix.
                    if (selectedBrand == Brands.Name.RAVEN || selectedBrand == Brands.Name.FJDYNAMICS)
                    {
                        List<string> nameList = new List<string>();
                        foreach (Line lab in shpLABLinePath.Features)
                        {
                            string layerName = lab.Attributes[3]?.Value?.ToString() ?? "";
                            layerName = layerName.GenerateSequenceName("LAB", ref nameList);
                            string savePath9 = string.Empty;
                            if (selectedBrand == Brands.Name.RAVEN)
                            {
                                savePath9 = Path.Combine(this.selectedFolder, subFolderPlot, "abLines",
                                    updatedFolder + "LAB" + " - " + layerName + ".shp");
                            }
                            else
                            {
                                savePath9 = Path.Combine(this.selectedFolder, subFolderPlot,
                                    updatedFolder + "LAB" + " - " + layerName + ".shp");
                            }
                            // As with CAB, one featureset per line, carrying the source EPSG.
                            Featureset layer = new Featureset(GeometryType.Line) { EPSG = shpLABLinePath.EPSG };
                            layer.Features.Add(lab);
                            result = Writer.SaveAsSHP(layer, savePath9, EPSG_OUT);
                        }
                    }
                    else
                    {
                        var savePath9 = Path.Combine(this.selectedFolder, subFolderPlot,
                            updatedFolder + "LAB" + ".shp");
                        result = Writer.SaveAsSHP(shpLABLinePath, savePath9, EPSG_OUT);
                    }
                }

                //save area points feature set
                if (shpPointFeature != null)
                {
                    // Points are written last, so when present their save result is what the
                    // method returns.
                    var savePath10 = Path.Combine(this.selectedFolder, subFolderPlot,
                        updatedFolder + "PointFeature.shp");
                    result = Writer.SaveAsSHP(shpPointFeature, savePath10, EPSG_OUT);
                }
            }
            return result;
        }

        /// <summary>
        /// Writes each featureset to selectedFolder under a name taken from its geometry type;
        /// empty featuresets are skipped, and an empty list returns false.
        /// </summary>
        internal bool ExportSHP(List<Featureset> LFeaturesets)
        {
            bool resultSet = false;

            foreach (Featureset fs in LFeaturesets)
            {
                GeometryType gtype = fs.GeometryType;
                string filename = string.Empty;
                // Polygon and Multipolygon both map to POLYGONS, so both write to POLYGONS.shp; a
                // type with no case keeps the empty name and saves as ".shp".
                switch (gtype)
                {
                    case GeometryType.Point:
                        filename = "POINTS";
                        break;
                    case GeometryType.Line:
                        filename = "LINES";
                        break;
                    case GeometryType.Polygon:
                        filename = "POLYGONS";
                        break;
                    case GeometryType.Multipolygon:
                        filename = "POLYGONS";
                        break;
                }

                if (fs.Features.Count > 0)
                {
                    string savePath = Path.Combine(this.selectedFolder, filename + ".shp");
                    // resultSet is overwritten on each save, so it reports only the last
                    // featureset written.
                    resultSet = Writer.SaveAsSHP(fs, savePath, EPSG_OUT);
                }
            }
            return resultSet;
        }

        internal bool ExportSHP(CLASSIFICATION_DATA objects)
        {
            bool result = false;
            foreach (CLASSIFICATION_DATA.APObject Object in objects.APObjects)
            {

            }
            return result;
        }
    }
}
