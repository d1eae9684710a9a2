/*
 * Writes a field's AB lines, AB curves, adaptive curves and boundaries as WGS 1984 shapefiles in a
 * folder for that field, after a license check made once in the constructor. ExportPRIVEREX cleans
 * the client, farm and field names, stores the folder path in _tempPath, works out which geometry
 * lists have items and calls the matching Add method for each. The Add methods read _tempPath and
 * _splitGroupsInFiles, so they only work after ExportPRIVEREX has set them. They share
 * LCurvesNames to keep output names distinct. They store any exception in _exception instead of
 * rethrowing, which stops only the rest of the loop that failed.
 */
using DotSpatial.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Teltano.FieldData;
using DotSpatial.Topology;
using DotSpatial.Projections;
using Teltano.Licensing;
using System.Text.RegularExpressions;
using Point = Teltano.FieldData.Point;
using Teltano.WELBEBEX;

namespace Teltano.PRIVEREX
{
    /// <summary>
    /// _tempPath, _splitGroupsInFiles and LCurvesNames are overwritten by each export call, while
    /// _exception keeps the most recent caught error and is never reset when a later call succeeds.
    /// </summary>
    public class PRIVEREX_EXPORT
    {
        /// <summary>
        /// Set once by the constructor; ExportPRIVEREX throws at its start while this is false, so
        /// nothing is written.
        /// </summary>
        public bool authorized { get; private set; } = false;
        /// <summary>
        /// Starts as a plain Exception rather than null, so it is never null before the first
        /// failure. It is replaced by the error of the last failed step, including errors caught
        /// inside the Add methods.
        /// </summary>
        public Exception _exception = new Exception();

        /// <summary>
        /// Relative folder joined under the output path, with the field's own folder one level
        /// below it: output "C:\out", farm "Sul" and field "T1" give C:\out\Dados\Talhoes\Sul-T1.
        /// </summary>
        private string _internalPath = @"Dados\Talhoes";
        private string _outputPath;
        private string _tempPath;

        /// <summary>
        /// Matches any run of characters other than hyphen, space, underscore, digits, letters a to
        /// z in either case, and letters from À to ž. Every name used for a folder or file goes
        /// through Regex.Replace with this pattern, so "Talhão #3/A" becomes "Talhão 3A".
        /// </summary>
        private string _regexExpression = @"(?i)[^\- _0-9a-zÀ-ž]+";

        /// <summary>
        /// Names already used for output files during the current Add method, consulted so a
        /// repeated name gets a suffix instead of reusing a file name.
        /// </summary>
        private List<string> LCurvesNames = new List<string>();
        /// <summary>
        /// Copied from the ExportPRIVEREX argument and read by AddAdaptives to choose one file per
        /// group or one file for all groups.
        /// </summary>
        private bool _splitGroupsInFiles;

        /// <summary>
        /// Initializes the license provider with the secret and checks the export feature at once,
        /// so the result is fixed for the life of the instance. The output path is only stored
        /// here; no folder is touched.
        /// </summary>
        public PRIVEREX_EXPORT(string secret, string outputPath)
        {
            
            LicenseProvider.Initialize(secret, "");
            authorized = LicenseProvider.ValidateFeature("PRIVEREX-EXP");

            _outputPath = outputPath;
        }

        /// <summary>
        /// Returns false when a cleaned name is empty, when the license check fails or when an
        /// error escapes the try block, in which case _exception holds it. Errors caught inside the
        /// Add methods do not change a true result.
        /// </summary>
        public bool ExportPRIVEREX(Teltano.FieldData.Field cField, bool SplitGroupsInFiles = false)
        {
            _splitGroupsInFiles = SplitGroupsInFiles;

            bool res = false;

            try
            {
                // The provider's stored exception is thrown so the catch below records it in
                // _exception and returns false.
                if (!authorized)
                    throw LicenseProvider.exception;

                //trata os caracteres inválidos
                var client = cField.ClientName;
                var farm = cField.FarmName;
                var nameField = cField.FieldName;

                // Cleaning comes before the empty check, so a name made only of removed
                // characters, such as "###", counts as empty. A null name makes Regex.Replace
                // throw, which the outer catch turns into a false result.
                client = Regex.Replace(client, _regexExpression, "").Trim();
                farm = Regex.Replace(farm, _regexExpression, "").Trim();
                nameField = Regex.Replace(nameField, _regexExpression, "").Trim();

                //verifica se os nomes estão vazios
                if (String.IsNullOrEmpty(client) | String.IsNullOrEmpty(farm) | String.IsNullOrEmpty(nameField))
                    return false;

                //monta um caminho temporario para criar os arquivos do talhão
                _tempPath = Path.Combine(_outputPath, _internalPath, farm + "-" + nameField);

                // Each flag records whether its list has items; a null list leaves the flag false
                // because a null Count compared with 0 is false.
                var isAdaptivesValid = false;
                var isExternalBoundaryValid = false;
                var isInternalBoundaryValid = false;
                var isHeadlineValid = false;
                var isABValid = false;

                if (cField.Adaptives?.Count > 0)
                    isAdaptivesValid = true;

                // AB lines set the headline flag and AB curves the AB flag; either one is enough
                // to call AddABs, which handles each list on its own.
                if (cField.ABLines?.Count > 0)
                    isHeadlineValid = true;

                if (cField.ABCurves?.Count > 0)
                    isABValid = true;

                var LbndExternal = new List<Boundary>();

                // If Boundaries is null, an empty list is used instead.
                LbndExternal = cField.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.External)?.ToList() ?? new List<Boundary>();

                if (LbndExternal.Count > 0)
                {
                    isExternalBoundaryValid = true;
                    var LHLExternal = cField.Headlands?.Where(x => x.Type == Boundary.BoundaryType.External)?.ToList();
                    var c = LHLExternal?.Count;
                }

                var LbndInterno = new List<Boundary>();

                // Internal boundaries are taken from the same Boundaries list by type, so
                // boundaries of types other than External and Internal are not written.
                LbndInterno = cField.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.Internal)?.ToList() ?? new List<Boundary>();

                if (LbndInterno.Count > 0)
                {
                    isInternalBoundaryValid = true;
                    var LHLInterno = cField.Headlands?.Where(x => x.Type == Boundary.BoundaryType.Internal)?.ToList();
                    var c = LHLInterno?.Count;
                }

                // The writers run in a fixed order, all writing into the same _tempPath folder: AB
                // lines and curves, then adaptive curves, then external and internal boundaries.
                if (isABValid | isHeadlineValid)
                    AddABs(cField.ABLines, cField.ABCurves);

                if (isAdaptivesValid)
                    AddAdaptives(cField.Adaptives);

                if (isExternalBoundaryValid)
                    AddExternalBoundaries(LbndExternal);

                if (isInternalBoundaryValid)
                    AddInternalBoundaries(LbndInterno);

                // Reached even when an Add method caught and stored an error, because those
                // methods do not rethrow.
                res = true;
            }
            catch (Exception ex)
            {
                GC.Collect();

                _exception = ex;
                return false;
            }

            GC.Collect();
            return res;

        }


        /// <summary>
        /// Writes each AB line and then each AB curve to its own shapefile named after its cleaned
        /// name. One line feature set is reused for both lists, with a single FID column holding
        /// that name.
        /// </summary>
        private void AddABs(List<ABLine> LABLines, List<ABCurve> LABCurves)
        {
            IFeatureSet fsLines;
          

            fsLines = new FeatureSet(FeatureType.Line);
            fsLines.CoordinateType = CoordinateType.Regular;
            fsLines.DataTable.Columns.Add(new DataColumn("FID", typeof(string)));

            if (LABLines?.Count > 0)
            {
                try
                {
                    // The curves below keep these names, so a curve named like a line gets a
                    // suffix and does not overwrite the line's file.
                    LCurvesNames = new List<string>();

                    for (int i = 0, count = LABLines.Count; i < count; i++)
                    {
                        // Features are cleared for every item, so each saved file holds exactly
                        // one line.
                        fsLines.Features.Clear();
                        ABLine cLine = LABLines[i];
                        string abName = cLine.Name;

                        abName = Regex.Replace(abName, _regexExpression, "").Trim();
                        // Fallback name when the source name cleans away entirely.
                        if (String.IsNullOrEmpty(abName))
                            abName = "Linha AB";

                        // A repeated name gets a number one above the count of recorded names that
                        // start with it. With "Linha AB" and "Linha AB 2" already recorded, a
                        // third "Linha AB" becomes "Linha AB 3". Names that merely share the same
                        // prefix are counted as well.
                        if (!LCurvesNames.Contains(abName))
                        {
                            LCurvesNames.Add(abName);
                        }
                        else
                        {
                            var a = LCurvesNames.FindAll(x => x.StartsWith(abName)).Count;
                            abName += " " + (a + 1);
                            LCurvesNames.Add(abName);
                        }

                        // An AB line is stored as a two-point segment from A to B.
                        var listPoints = new List<Point>() { cLine.A, cLine.B };


                        var result1 = fsLines.AddFeature(new LineString(listPoints.ToCoordinate())).DataRow;
                        result1["FID"] = abName;

                        if (fsLines.Features.Count > 0)
                        {

                            // The projection is set before each save, and SaveAs with overwrite
                            // true replaces any file that already has the same name.
                            fsLines.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

                            var filename = Path.Combine(_tempPath, $"{abName}" + ".shp");
                            fsLines.SaveAs(filename, true);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The error is stored and the remaining lines are skipped, but the curve block
                    // below still runs.
                    _exception = ex;
                }

            }



            if (LABCurves?.Count > 0)
            {
                try
                {
                    // When there were no lines, the list is started fresh here because the line
                    // branch did not reset it. This keeps names left from an earlier call out of
                    // the comparison.
                    if (!(LABLines?.Count > 0))
                        LCurvesNames = new List<string>();

                    for (int i = 0, count = LABCurves.Count; i < count; i++)
                    {
                        fsLines.Features.Clear();
                        ABCurve cABCurve = LABCurves[i];
                        string abName = cABCurve.Name;

                        abName = Regex.Replace(abName, _regexExpression, "").Trim();
                        if (String.IsNullOrEmpty(abName))
                            abName = "Curva AB";

                        List<Point> listPoints;
                        if (!LCurvesNames.Contains(abName))
                        {
                            LCurvesNames.Add(abName);                            
                        }
                        else
                        {
                            var a = LCurvesNames.FindAll(x => x.StartsWith(abName)).Count;
                            abName += " " + (a + 1);
                            LCurvesNames.Add(abName);
                        }

                        // The curve's points are used in their stored order as the line's
                        // vertices.
                        listPoints = cABCurve.Points;

                        var result2 = fsLines.AddFeature(new LineString(listPoints.ToCoordinate())).DataRow;
                        result2["FID"] = abName;

                        if (fsLines.Features.Count > 0)
                        {

                            fsLines.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

                            var filename = Path.Combine(_tempPath, $"{abName}" + ".shp");
                            fsLines.SaveAs(filename, true);
                        }
                    }
                }
                catch (Exception ex)
                {
                    _exception = ex;
                }

            }

            fsLines = null;
        }

        /// <summary>
        /// Writes adaptive curves grouped by their Group key, either as one shapefile per group or
        /// as all groups in one shapefile, depending on _splitGroupsInFiles.
        /// </summary>
        private void AddAdaptives(List<AdaptiveCurve> LAdaptives)
        {

            var fsLines = new FeatureSet(FeatureType.Line);
            fsLines.CoordinateType = CoordinateType.Regular;
            fsLines.DataTable.Columns.Add(new DataColumn("FID", typeof(string)));


            // A fresh list, so adaptive names are compared only with each other and not with the
            // AB names recorded earlier.
            LCurvesNames = new List<string>();

            if (LAdaptives?.Count > 0)
            {
                try
                {

                    // Groups are sorted by key, so the processing order and the first owner of a
                    // shared name follow the group keys.
                    var cAdaptivesGrouped = LAdaptives.GroupBy(x => x.Group).OrderBy(x=> x.Key).ToList();


                    for (int i = 0; i < cAdaptivesGrouped.Count; i++)
                    {
                        // In combined mode features are not cleared, so every group's curves build
                        // up for the single save after the loop.
                        if (_splitGroupsInFiles)
                            fsLines.Features.Clear();

                        var cAdaptiveGrouped = cAdaptivesGrouped[i];
                        var group = cAdaptiveGrouped.Key;

                        var list = cAdaptiveGrouped.ToList();
                        // The group is named after its most common curve name, which is then
                        // cleaned.
                        string adaptiveName = list.FindMostCommonName();
                       
                        adaptiveName = Regex.Replace(adaptiveName, _regexExpression, "").Trim();

                        if (String.IsNullOrEmpty(adaptiveName))
                            adaptiveName = "CURVA";

                        // Only a name not yet used is recorded. A repeat gets the group key
                        // appended instead of a counter, and only when there is more than one
                        // group and the key is not "00". Example: groups "01" and "02" both named
                        // "Talhao" give "Talhao" and "Talhao 02".
                        var isFirstTaken = false;
                        if (!LCurvesNames.Contains(adaptiveName))
                        {
                            isFirstTaken = true;
                            LCurvesNames.Add(adaptiveName);
                        }



                        if ((cAdaptivesGrouped.Count > 1) && (group != "00") && (!isFirstTaken))
                            adaptiveName += " " + group;

                        List<Point> listPoints;


                        foreach (var cCurve in list)
                        {
                            // Curves with fewer than two points are skipped, since a line string
                            // needs at least two vertices.
                            if (cCurve.Points.Count >= 2)
                            {
                                listPoints = cCurve.Points;
                                var result = fsLines.AddFeature(new LineString(listPoints.ToCoordinate())).DataRow;
                                result["FID"] = adaptiveName;
                            }

                        }

                        // In split mode a group whose curves were all skipped writes no file.
                        if ((_splitGroupsInFiles) && (fsLines.Features.Count > 0))
                        {
                            fsLines.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

                            var filename = Path.Combine(_tempPath, $"{adaptiveName}" + ".shp");
                            fsLines.SaveAs(filename, true);
                        }


                    }

                }
                catch (Exception ex)
                {
                    // A stored error stops the remaining groups, but in combined mode the curves
                    // collected before the failure are still saved below.
                    _exception = ex;
                }

                if ((!_splitGroupsInFiles) && (fsLines.Features.Count > 0))
                {
                    fsLines.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                    var nameTemp = "Adaptaveis.shp";
                    // LCurvesNames holds only names that were new, so a count of one means every
                    // group cleaned to the same name, or there was one group. The file then takes
                    // that name instead of "Adaptaveis".
                    if (LCurvesNames.Count == 1)
                        nameTemp = $"{LCurvesNames[0]}" + ".shp";

                    var filename = Path.Combine(_tempPath, nameTemp);


                    fsLines.SaveAs(filename, true);
                }
            }
            

            fsLines = null;
        }

        /// <summary>
        /// Writes external boundaries as polygon shapefiles, one file for each distinct boundary
        /// Name, each holding every polygon with that name.
        /// </summary>
        private void AddExternalBoundaries(List<Boundary> LBndExt)
        {
            if (LBndExt?.Count > 0)
            {
                IFeatureSet fsPoligon;
              
                fsPoligon = new FeatureSet(FeatureType.Polygon);
                fsPoligon.CoordinateType = CoordinateType.Regular;
              
                try
                {
                    
                    fsPoligon.DataTable.Columns.Add(new DataColumn("FID", typeof(string)));


                    // Grouping uses the raw Name; cleaning is applied only when the file name is
                    // built.
                    var cBoundariesByFarmGroup = LBndExt.GroupBy(x => x.Name).ToList();

                    for (int i = 0; i < cBoundariesByFarmGroup.Count; i++)
                    {
                        fsPoligon.Features.Clear();
                        var list = cBoundariesByFarmGroup[i].ToList();

                        
                        for (int j = 0; j < list.Count; j++)
                        {
                            var cBoundary = list[j];
                            // The FID column stores the raw group key, not the cleaned file name.
                            fsPoligon.AddFeature(new Polygon(cBoundary.Points.ToCoordinate())).DataRow["FID"] = cBoundariesByFarmGroup[i].Key;
                        }
                        if (fsPoligon.Features.Count > 0)
                        {
                            // Fallback file name for a group whose name cleans to empty. A null
                            // name makes Regex.Replace throw, which ends the loop through the
                            // catch.
                            var defaultName = "Lim. Externo";

                            var boundaryName = cBoundariesByFarmGroup[i].Key;

                            boundaryName = Regex.Replace(boundaryName, _regexExpression, "").Trim();

                            if (!String.IsNullOrEmpty(boundaryName))
                                defaultName = boundaryName;

                            fsPoligon.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                            
                            var filename = Path.Combine(_tempPath, $"{defaultName}" + ".shp");
                            fsPoligon.SaveAs(filename, true);
                        }
                    }

                    fsPoligon = null;
                }
                catch (Exception ex)
                {
                    // Groups after the failing one are skipped, while files already saved stay on
                    // disk.
                    _exception = ex;
                    fsPoligon = null;
                }
            }
        }
        /// <summary>
        /// Follows the same steps as AddExternalBoundaries for internal boundaries, with "Lim.
        /// Interno" as the fallback file name.
        /// </summary>
        private void AddInternalBoundaries(List<Boundary> LBndInt)
        {
            if (LBndInt?.Count > 0)
            {
                IFeatureSet fsPoligon = new FeatureSet(FeatureType.Polygon);
                fsPoligon.CoordinateType = CoordinateType.Regular; 

                try
                {
                    fsPoligon.DataTable.Columns.Add(new DataColumn("FID", typeof(string)));


                    var cBoundariesByFarmGroup = LBndInt.GroupBy(x => x.Name).ToList();

                    for (int i = 0; i < cBoundariesByFarmGroup.Count; i++)
                    {
                        fsPoligon.Features.Clear();
                        var list = cBoundariesByFarmGroup[i].ToList();


                        for (int j = 0; j < list.Count; j++)
                        {
                            var cBoundary = list[j];
                            fsPoligon.AddFeature(new Polygon(cBoundary.Points.ToCoordinate())).DataRow["FID"] = cBoundariesByFarmGroup[i].Key;
                        }
                        if (fsPoligon.Features.Count > 0)
                        {
                            var defaultName = "Lim. Interno";
                            var boundaryName = cBoundariesByFarmGroup[i].Key;

                            boundaryName = Regex.Replace(boundaryName, _regexExpression, "").Trim();

                            if (!String.IsNullOrEmpty(boundaryName))
                                defaultName = boundaryName;

                            fsPoligon.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                            
                            var filename = Path.Combine(_tempPath, $"{defaultName}" + ".shp");
                            fsPoligon.SaveAs(filename, true);
                        }
                    }
                    fsPoligon = null;
                }
                catch (Exception ex)
                {
                    _exception = ex;
                    fsPoligon = null;
                }
            }
        }
    }
}
