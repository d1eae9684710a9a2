/*
 * Exports a field's guidance lines and boundaries as a zip of shapefiles plus an INI descriptor.
 * ExportVELBEVO cleans the client, farm and field names, splits boundaries into external and
 * internal, then calls AddGuidances, AddExternalBoundary and AddInternalBoundaries. Each of these
 * writes its own shapefile into a random temporary folder under the output path. The external
 * boundary's generated ID is handed to AddInternalBoundaries so that passable holes carry their
 * parent's uuid. CreateFieldSHP makes the field ID written into the INI, then the folder's files
 * are zipped to the output path and the folder is removed. The helpers catch their own exceptions
 * into _exception and carry on, so an export can succeed with some files absent.
 */
using DotSpatial.Data;
using DotSpatial.Topology;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Teltano.FieldData;
using Teltano.GeoAPI;
using Teltano.Licensing;
using Point = Teltano.FieldData.Point;
using Feature = DotSpatial.Data.Feature;
using Polygon = DotSpatial.Topology.Polygon;

namespace Teltano.WELVEDEX
{
    /// <summary>
    /// Each instance exports one or more fields to the folder given at construction, and keeps the
    /// last caught exception in _exception rather than rethrowing it.
    /// </summary>
    public class VELBEVO_EXPORT
    {
        /// <summary>
        /// Static, so every instance shares it: each constructor call overwrites the flag, and the
        /// last license validated decides whether any instance may export.
        /// </summary>
        public static bool authorized { get; private set; }
        /// <summary>
        /// Folder that receives the finished zip; the per-export temporary folder is created
        /// beneath it.
        /// </summary>
        private string _outputPath;
        /// <summary>
        /// Set anew at the start of each ExportVELBEVO call, and read by every helper that saves a
        /// shapefile, so the helpers are only meaningful after that assignment.
        /// </summary>
        private string _tempPath;
        /// <summary>
        /// Fixed value written to the height column of every guidance feature.
        /// </summary>
        private int defaultElevation = 600;

        /// <summary>
        /// Names already used in the current guidance category. It is replaced with an empty list
        /// before lines, before curves and before adaptive groups, so a duplicate is only detected
        /// within one category.
        /// </summary>
        List<string> LCurvesNames = new List<string>();

        #region import exceptions
        /// <summary>
        /// Starts as a non-null placeholder, so callers can read it before any failure; it holds
        /// the most recent exception from the export or from any helper.
        /// </summary>
        public Exception _exception = new Exception();
        #endregion import exceptions



        /// <summary>
        /// Inicializa a exportação e valida a licença
        /// </summary>
        /// <param name="secret"> Key para gerar licensa</param>
        /// <param name="outputPath"> Path para retorno do arquivo zip com shapes</param>
        public VELBEVO_EXPORT(string secret, string outputPath)
        {
            // The license must be initialised before the feature check on the next line, which
            // reads its result.
            LicenseProvider.Initialize(secret, "");
            authorized = LicenseProvider.ValidateFeature("VELBEVO-EXP");
            this._outputPath = outputPath;
        }

        /// <summary>
        /// Returns true once the field's ID file and INI have been written, whether or not zipping
        /// then succeeds. It returns false when the license check fails, when a cleaned name is
        /// empty, when there is nothing to export, or when an exception escapes (that exception is
        /// stored in _exception).
        /// </summary>
        public bool ExportVELBEVO(Field cField)
        {
            bool ret = false;
            try
            {
                // Throws the provider's stored exception, so the catch below records it in
                // _exception and returns false.
                if (!authorized) throw LicenseProvider.exception;
                // A random name gives each export its own folder, so files from an earlier run are
                // never mixed into this zip.
                _tempPath = System.IO.Path.Combine(_outputPath, System.IO.Path.GetRandomFileName());

                var cnt = cField.ClientName;
                var fnt = cField.FarmName;
                var fdt = cField.FieldName;
                // Case-insensitive; it removes every run of characters other than hyphen, space,
                // underscore, digits, ASCII letters and the À-ž range. For example "Fazenda #1!"
                // becomes "Fazenda 1".
                var pattern = @"(?i)[^\-\ _0-9a-zÀ-ž]+";
                cnt = (Regex.Replace(cnt, pattern, "")).Trim();
                fnt = (Regex.Replace(fnt, pattern, "")).Trim();
                fdt = (Regex.Replace(fdt, pattern, "")).Trim();
                // Non-short-circuit OR, but all three operands are evaluated safely. An empty name
                // exits with false and leaves _exception untouched.
                if (string.IsNullOrEmpty(cnt) | string.IsNullOrEmpty(fnt) | string.IsNullOrEmpty(fdt)) return false;


                bool bndExtExists = false;
                bool bndIntExists = false;
                bool adaptiveACExists = false;
                bool ablinesExists = false;
                bool abcurvesExists = false;

                // Os elementos devem ser exportados?
                if (cField.Adaptives?.Count > 0)
                    adaptiveACExists = true;

                // The null-conditional makes a null list compare as false, so a null collection
                // counts the same as an empty one.
                if (cField.ABLines?.Count > 0)
                    ablinesExists = true;

                if (cField.ABCurves?.Count > 0)
                    abcurvesExists = true;

                // verifica Boundaries
                var LBndExt = new List<Boundary>();
                var LBndInt = new List<Boundary>();
                var LHdExt = new List<Headland>();
                var LHdInt = new List<Headland>();
                // Internal boundaries and headlands are only examined when at least one external
                // boundary exists; without one, internal boundaries are ignored.
                LBndExt = cField.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.External).ToList() ?? new List<Boundary>();
                if (LBndExt.Count > 0)
                {
                    bndExtExists = true;

                    LHdExt = cField.Headlands?.Where(x => x.Type == Boundary.BoundaryType.External).ToList() ?? new List<Headland>();
                    _ = LHdExt.Count;

                    LBndInt = cField.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.Internal).ToList();
                    if (LBndInt.Count > 0)
                    {
                        bndIntExists = true;

                        LHdInt = cField.Headlands?.Where(x => x.Type == Boundary.BoundaryType.Internal).ToList() ?? new List<Headland>();
                        _ = LHdInt.Count;
                    }
                }


                // Guidances are written before the boundaries, but they are independent of them;
                // the guidance helper swallows its own errors, so a failure there doesn't stop the
                // boundary export.
                if (abcurvesExists | ablinesExists | adaptiveACExists)
                    AddGuidances(cField.ABLines, cField.ABCurves, cField.Adaptives);


                string bndID = "";
                if (bndExtExists)
                {
                    // Returns the generated uuid, or an empty string when nothing could be built,
                    // in which case the internal boundaries are skipped.
                    bndID = AddExternalBoundary(LBndExt);

                    if (bndIntExists && !string.IsNullOrEmpty(bndID))
                        AddInternalBoundaries(LBndInt, bndID);
                }

                string fieldID = "";
                // The field file, INI and zip are produced only if at least one kind of data
                // existed, even if every helper above failed and wrote nothing.
                if (abcurvesExists | ablinesExists | adaptiveACExists | bndExtExists)
                {
                    var outFileName = MountOutputFileName(cnt, fnt, fdt);
                    // Spaces are replaced only in the file names; the INI NAME entry keeps the
                    // spaced form, e.g. "NORTH PLOT-Green Vall-Smith Agro" is written to disk as
                    // "NORTH_PLOT-Green_Vall-Smith_Agro.ini".
                    var shpFileName = outFileName.Replace(' ', '_');
                    fieldID = CreateFieldSHP(outFileName);
                    if (!string.IsNullOrEmpty(fieldID))
                    {
                        var iniFile = Path.Combine(_tempPath, shpFileName + ".ini");
                        CreateINI(iniFile, outFileName, fieldID);

                        // Runs after the INI is written and before zipping, so the removed field
                        // geometry files never reach the archive.
                        DeleteNotNeededFiles(_tempPath);

                        var zipFile = Path.Combine(_outputPath, shpFileName + ".zip");

                        // The temporary folder is removed only when the zip exists; otherwise it
                        // remains under the output path with the unzipped files.
                        if (ZipFieldFiles(_tempPath, zipFile))
                        {
                            Directory.Delete(_tempPath, true);
                        }

                        ret = true;
                    }
                }
            }
            catch (Exception ex)
            {
                // Collection is forced on both the failure and the success path after the feature
                // sets have been dropped.
                GC.Collect();
                _exception = ex;
                return false;
            }
            GC.Collect();
            return ret;
        }

        /// <summary>
        /// All three kinds of guidance go into one line shapefile with designator, height and
        /// comment columns. Each kind has its own try block, so an exception in one kind keeps the
        /// features already added and still lets the other kinds run.
        /// </summary>
        private void AddGuidances(List<ABLine> LABLines, List<ABCurve> LABCurves, List<AdaptiveCurve> LAdaptives)
        {
            var newSurfaceSHP = new FeatureSet(FeatureType.Line);
            newSurfaceSHP.CoordinateType = CoordinateType.Regular;
            // Every feature added below fills all three columns: its name, defaultElevation and an
            // empty comment.
            newSurfaceSHP.DataTable.Columns.Add(new DataColumn("designator", typeof(string)));
            newSurfaceSHP.DataTable.Columns.Add(new DataColumn("height", typeof(double)));
            newSurfaceSHP.DataTable.Columns.Add(new DataColumn("comment", typeof(string)));

            // Process LABLine
            if (LABLines?.Count > 0)
            {
                try
                { 
                    LCurvesNames = new List<string>();
                    for (var i = 0; i < LABLines.Count; i++)
                    {
                        var LABLine = LABLines[i];
                        string abName = LABLine.Name;
                        // An unnamed line gets the default "AB Line", and it is then deduplicated
                        // like any other name.
                        if (string.IsNullOrEmpty(abName))
                            abName = "AB Line";

                        if (!LCurvesNames.Contains(abName))
                            LCurvesNames.Add(abName);
                        else
                        {
                            var q = LCurvesNames.FindAll(x => x.StartsWith(abName)).Count;
                            abName = $"{abName} {(q+1).ToString()}";
                            LCurvesNames.Add(abName);
                        }

                        // An AB line becomes a two-point line string from A to B.
                        var newFeature = newSurfaceSHP.AddFeature(new LineString(DSExtensions.ToCoordinate(new List<Point> { LABLine.A, LABLine.B })));
                        newFeature.DataRow["designator"] = abName;
                        newFeature.DataRow["height"] = defaultElevation;
                        newFeature.DataRow["comment"] = "";
                    }
                }                
                catch (Exception ex)
                {
                    _exception = ex;
                }
            }


            // Process LABCurves
            if (LABCurves?.Count > 0)
            {
                try
                { 
                    LCurvesNames = new List<string>();
                    for (var i = 0; i < LABCurves.Count; i++)
                    {
                        var LABCurve = LABCurves[i];
                        string abName = LABCurve.Name;
                        if (string.IsNullOrEmpty(abName))
                            abName = "AB Curve";

                        if (!LCurvesNames.Contains(abName))
                            LCurvesNames.Add(abName);
                        else
                        {
                            var q = LCurvesNames.FindAll(x => x.StartsWith(abName)).Count;
                            abName = $"{abName} {(q+1).ToString()}";
                            LCurvesNames.Add(abName);
                        }

                        // The curve's full point list is used as stored, without resampling.
                        var coordList = LABCurve.Points;

                        var newFeature = newSurfaceSHP.AddFeature(new LineString(DSExtensions.ToCoordinate(coordList)));
                        newFeature.DataRow["designator"] = abName;
                        newFeature.DataRow["height"] = defaultElevation;
                        newFeature.DataRow["comment"] = "";
                    }
                }                
                catch (Exception ex)
                {
                    _exception = ex;
                }
            }


            // Process LAdaptives
            if (LAdaptives?.Count > 0)
            {
                try
                { 
                    LCurvesNames = new List<string>();
                    // Adaptive curves are grouped by their Group key and ordered by it, so each
                    // group becomes one multi-line feature, written in key order.
                    var adaptCGroup = LAdaptives.GroupBy(x => x.Group).OrderBy(x => x.Key).ToList();
                    for (var g = 0; g < adaptCGroup.Count; g++)
                    {
                        var aCG = adaptCGroup[g];
                        var grpID = aCG.Key;
                        var aCs = aCG.ToList();
                        // The group's name comes from the FindMostCommonName extension; "Multi1"
                        // is used when it returns nothing.
                        var geoName = aCs.FindMostCommonName();

                        if (string.IsNullOrEmpty(geoName))
                            geoName = "Multi1";

                        var addNew = false;
                        if (!LCurvesNames.Contains(geoName))
                        {
                            addNew = true;
                            LCurvesNames.Add(geoName);
                        }
                        // The group ID is appended only when the name was already used, there is
                        // more than one group, and the ID is not "00". A repeated name in a
                        // single-group field, or under group "00", is kept unchanged.
                        if (adaptCGroup.Count > 1 && grpID != "00" && !addNew)
                            geoName = geoName + " " + grpID;

                        List<DotSpatial.Topology.LineString> newFeatures = new List<LineString>();
                        foreach (var aC in aCs)
                        {
                            // Curves with fewer than two points are skipped, because a line string
                            // needs at least two.
                            if (aC.Points.Count >= 2)
                            {
                                // Espacamento_WELVEDEX is called with 18 and returns several point
                                // lists; each list becomes its own line string inside the group's
                                // multi-line.
                                var coordList = aC.Points.Espacamento_WELVEDEX(18d);
                                foreach (var l in coordList)
                                {
                                    newFeatures.Add(new LineString(DSExtensions.ToCoordinate(l)));
                                }
                            }

                        }

                        // A group whose curves were all skipped adds no feature.
                        if (newFeatures.Count > 0)
                        {
                            var newFeature = newSurfaceSHP.AddFeature(new MultiLineString(newFeatures));
                            newFeature.DataRow["designator"] = geoName;
                            newFeature.DataRow["height"] = defaultElevation;
                            newFeature.DataRow["comment"] = "";
                        }
                    }
                }                
                catch (Exception ex)
                {
                    _exception = ex;
                }
            }


            // The shapefile is written only when at least one feature from any of the three kinds
            // was added.
            if (newSurfaceSHP.Features.Count > 0)
            {
                var fixWaylineFilename = "FIXED_WAYLINES.shp";
                var fixWaylineFile = Path.Combine(_tempPath, fixWaylineFilename);
                newSurfaceSHP.SaveAs(fixWaylineFile, true);
            }

            newSurfaceSHP = null;

        }

        /// <summary>
        /// Writes all external boundaries as a single polygon and returns its braced GUID. The
        /// result is empty when the list is empty or when an exception is thrown before the ID is
        /// assigned.
        /// </summary>
        private string AddExternalBoundary(List<Boundary> LBndExt)
        {
            var bndId = "";
            if (LBndExt?.Count > 0)
            {
                try { 
                    var newSurfaceSHP = new FeatureSet(FeatureType.Polygon);
                    // Uses Z coordinates, unlike the guidance file, which uses Regular
                    // coordinates.
                    newSurfaceSHP.CoordinateType = CoordinateType.Z;
                    newSurfaceSHP.DataTable.Columns.Add(new DataColumn("uuid", typeof(string)));
                    newSurfaceSHP.DataTable.Columns.Add(new DataColumn("designator", typeof(string)));

                    List<Point> pnts = new List<Point>();
                    if (LBndExt.Count == 1)
                    {
                        // With a single boundary its points are used directly, with no ring
                        // closing.
                        pnts = LBndExt[0].Points;
                    }
                    else if (LBndExt.Count > 1)
                    {
                        // Há mais de 1 talhão para agrupar
                        List<NetTopologySuite.Geometries.MultiPolygon> mls = new List<NetTopologySuite.Geometries.MultiPolygon>();
                        foreach (var bnd in LBndExt)
                        {
                            // Para conectar os talhões, o método utiliza poligonos, por isso temos que
                            // garantir que os talhões são aptos (primeira coordenada igual a última)
                            // caso contrário o método retornará nulo.
                            if (bnd.Points[0].X != bnd.Points.LastOrDefault().X || bnd.Points[0].Y != bnd.Points.LastOrDefault().Y)
                                bnd.Points.Add(bnd.Points[0]);

                            // The closing point added above is appended to the boundary's own
                            // Points list, so the caller's Boundary objects are changed too.
                            var poly = new NetTopologySuite.Geometries.Polygon(new NetTopologySuite.Geometries.LinearRing(bnd.Points.ToCoordinateList_NTS().ToArray()));
                            var multi = new NetTopologySuite.Geometries.MultiPolygon(new[] { poly });
                            mls.Add(multi);
                        }
                        // conecta_talhoes joins the polygons; its coordinates become the points of
                        // the single exported polygon.
                        var bnds = mls.conecta_talhoes();
                        if (bnds != null && bnds.Coordinates.Length != 0)
                        {
                            pnts = bnds.Coordinates.ToTeltanoPoint();
                        }

                        // When joining yields null or no coordinates, only the first boundary is
                        // exported and the others are dropped.
                        if (pnts.Count == 0)// caso falhe, usa apenas o primeiro boundary
                            pnts = LBndExt[0].Points;

                    }

                    string newName = "EXT. BOUNDARY";
                    // The designator is always taken from the first boundary, even when several
                    // have been joined.
                    var Bname = LBndExt[0].Name;
                    if (!string.IsNullOrEmpty(Bname))
                        newName = Bname;

                    var newBoundary = newSurfaceSHP.AddFeature(new Polygon(pnts.ToCoordinate()));
                    // Formatted as a GUID in braces, e.g.
                    // "{1b4e28ba-2fa1-11d2-883f-0016d3cca427}". The same string is written to each
                    // internal hole row.
                    bndId = $"{{{Guid.NewGuid().ToString()}}}";
                    // bndId is assigned before the file is saved, so an exception thrown while
                    // saving still returns this ID to the caller.
                    newBoundary.DataRow["uuid"] = bndId;
                    newBoundary.DataRow["designator"] = newName;


                    if (newSurfaceSHP.Features.Count > 0)
                    {
                        var bndIntFilename = "BOUNDARY.shp";
                        var bndIntFile = Path.Combine(_tempPath, bndIntFilename);
                        newSurfaceSHP.SaveAs(bndIntFile, true);
                    }

                    newSurfaceSHP = null;
                }                
                catch (Exception ex)
                {
                    _exception = ex;
                }

            }

            return bndId;
        }

        /// <summary>
        /// Passable boundaries go to a holes file that is linked to the external boundary through
        /// bndId. Non-passable ones go to an obstacles file that has no uuid column. Both lists are
        /// built first, and one shared try means an exception in the holes part skips the
        /// obstacles.
        /// </summary>
        private void AddInternalBoundaries(List<Boundary> LBndInt, string bndId)
        {
            if (LBndInt?.Count > 0)
            {
                try {
                    var LintB0 = LBndInt.Where(x => x.Passable).ToList(); // Área que pode passar = Cannot Plant Area
                    var LintB1 = LBndInt.Where(x => !x.Passable).ToList(); // Área que não pode passar = Obstacles

                    // Adiciona os Internals Boundaries que podem ser atravessados
                    var newSurfaceSHP = new FeatureSet(FeatureType.Polygon);
                    newSurfaceSHP.CoordinateType = CoordinateType.Z;
                    newSurfaceSHP.DataTable.Columns.Add(new DataColumn("uuid", typeof(string)));
                    newSurfaceSHP.DataTable.Columns.Add(new DataColumn("designator", typeof(string)));

                    int c = 0;
                    var countBnds = LintB0.Count;
                    for (int i = 0; i < countBnds; i++)
                    {
                        var intB = LintB0[i];
                        // The counter advances for every boundary, named or not, so unnamed ones
                        // keep their position: with a named first entry, the next unnamed one is
                        // "INT. BOUNDARY 1".
                        string newName = "INT. BOUNDARY " + c++;
                        var Bname = intB.Name;
                        if (!string.IsNullOrEmpty(Bname))
                            newName = Bname;

                        var newHoles = newSurfaceSHP.AddFeature(new Polygon(DSExtensions.ToCoordinate(intB.Points)));
                        // Each hole carries its parent's uuid, not an ID of its own.
                        newHoles.DataRow["uuid"] = bndId;
                        newHoles.DataRow["designator"] = newName;
                    }

                    if (newSurfaceSHP.Features.Count > 0)
                    {
                        var bndIntFilename = "BOUNDARY_HOLES.shp";
                        var bndIntFile = Path.Combine(_tempPath, bndIntFilename);
                        newSurfaceSHP.SaveAs(bndIntFile, true);
                    }

                    newSurfaceSHP = null;



                    // Adiciona os Internals Boundaries que NÃO podem ser atravessados
                    var newSurfaceSHP1 = new FeatureSet(FeatureType.Polygon);
                    newSurfaceSHP1.CoordinateType = CoordinateType.Z;
                    newSurfaceSHP1.DataTable.Columns.Add(new DataColumn("designator", typeof(string)));

                    // Numbering restarts at 0 for obstacles, so an obstacle and a hole can both
                    // get "INT. BOUNDARY 0".
                    c = 0;
                    countBnds = LintB1.Count;
                    for (int i = 0; i < countBnds; i++)
                    {
                        var intB = LintB1[i];
                        string newName = "INT. BOUNDARY " + c++;
                        var Bname = intB.Name;
                        if (!string.IsNullOrEmpty(Bname))
                            newName = Bname;

                        var newHoles = newSurfaceSHP1.AddFeature(new Polygon(DSExtensions.ToCoordinate(intB.Points)));
                        newHoles.DataRow["designator"] = newName;
                    }

                    if (newSurfaceSHP1.Features.Count > 0)
                    {
                        var aObsFilename = "AREA_OBSTACLES.shp";
                        var aObsFile = Path.Combine(_tempPath, aObsFilename);
                        newSurfaceSHP1.SaveAs(aObsFile, true);
                    }

                    newSurfaceSHP1 = null;
                }
                catch (Exception ex)
                {
                    _exception = ex;
                }
            }
        }

        /// <summary>
        /// Creates a new braced GUID for the field and saves it with the name as a single point at
        /// (0, 0). That point only carries the attributes, and the ID is returned for the INI.
        /// </summary>
        private string CreateFieldSHP(string fieldName)
        {
            var fieldID = $"{{{Guid.NewGuid().ToString()}}}";

            #region Create ClientFarmField
            // cria o arquivo client-farm-field com nome/ID compatível com o do imports dos demais dados
            var entrShop = new FeatureSet(FeatureType.Point);
            entrShop.CoordinateType = CoordinateType.Regular;
            entrShop.DataTable.Columns.Add(new DataColumn("uuid", typeof(string)));
            entrShop.DataTable.Columns.Add(new DataColumn("designator", typeof(string)));
            var entity = entrShop.AddFeature(new DotSpatial.Topology.Point(0.0, 0.0));
            entity.DataRow["uuid"] = fieldID;
            entity.DataRow["designator"] = fieldName;

            var cltFrmFldFilename = "FIELD.shp";
            var cltFrmFldFile = Path.Combine(_tempPath, cltFrmFldFilename);
            // SaveAs writes a set of sibling files. DeleteNotNeededFiles later removes the .shp
            // and .shx, leaving any remaining file of that set, such as a .dbf, to go into the
            // zip.
            entrShop.SaveAs(cltFrmFldFile, true);
            #endregion Create ClientFarmField

            return fieldID;
        }

        private void CreateINI(string file, string fieldName, string fieldID)
        {
            // The check is case-insensitive, so "Field.INI" is kept as is, while "Field" becomes
            // "Field.ini".
            if (!file.ToLowerInvariant().EndsWith(".ini"))
                file = file + ".ini";

            // Opened for overwrite, not append, so a second call replaces the file.
            using (var streamWriter = new StreamWriter(file, false, Encoding.UTF8))
            {
                streamWriter.WriteLine("[General]");
                // This line is written verbatim and is not computed from any exported file.
                streamWriter.WriteLine("Md5=@ByteArray(97f0b749b7a361d769127107b3d4591b)");
                streamWriter.WriteLine("NAME=" + fieldName);
                streamWriter.WriteLine("UUID=" + fieldID);
                streamWriter.WriteLine("DATASOURCE=TELTANO");
                streamWriter.WriteLine("Version=1.0");
                // The NAME and UUID entries must come from the same call as the field file, so
                // that the INI and the field attributes match.
                streamWriter.WriteLine("TYPE=8");
            }
        }

        /// <summary>
        /// Only the geometry and index files of the field set are removed; a missing file is
        /// ignored.
        /// </summary>
        private void DeleteNotNeededFiles(string filePath)
        {
            var file = Path.Combine(filePath, "FIELD.shp");
            if (File.Exists(file))
            {
                File.Delete(file);
            }
            file = Path.Combine(filePath, "FIELD.shx");
            if (File.Exists(file))
            {
                File.Delete(file);
            }
        }

        /// <summary>
        /// Returns true whenever the archive file exists after writing. The search includes
        /// subfolders, but entries are stored under the bare file name, so the zip has no folder
        /// structure.
        /// </summary>
        private bool ZipFieldFiles(string pathOrigin, string zipFile)
        {
            if (!zipFile.ToLowerInvariant().EndsWith(".zip"))
                zipFile = zipFile + ".zip";
            // An existing zip of the same name is deleted first, because Create mode cannot open
            // an existing file.
            if (File.Exists(zipFile))
                File.Delete(zipFile);

            // Only .shp, .dbf, .shx and .ini files are packed, compared in lowercase; any other
            // file in the folder stays out of the archive.
            var files = Directory.EnumerateFiles(pathOrigin, "*.*", SearchOption.AllDirectories).Where(s => s.ToLower().EndsWith(".shp") || s.ToLower().EndsWith(".dbf") || s.ToLower().EndsWith(".shx") || s.ToLower().EndsWith(".ini")).ToList();
            using (ZipArchive archive = ZipFile.Open(zipFile, ZipArchiveMode.Create))
            {
                foreach (string file in files)
                {
                    var fi = new FileInfo(file);
                    archive.CreateEntryFromFile(file, fi.Name);
                }
            }
            if (File.Exists(zipFile))
                return true;
            else
                return false;
        }

        /// <summary>
        /// Builds a name of at most 32 characters: FIELD in upper case, then a hyphen, FARM, a
        /// hyphen and CLIENT, each in capitalised form. Client and farm share the space left after
        /// the field part and the two separators.
        /// </summary>
        private string MountOutputFileName(string CLIENT, string FARM, string FIELD)
        {
            string newOutName;
            string iniSep = "-"; // default initial separator
            // This initial value is always replaced by one of the two branches below.
            string fileName = FIELD.ToLowerInvariant();
            var fNSize = 32; 
            var fldSize = FIELD.Length;
            if (fldSize > fNSize) fldSize = fNSize; // this field name max size is 32 (chars)
            // Integer division splits the remainder evenly. For example, a 10-character field
            // leaves (32 - 2 - 10) / 2 = 10 characters each for client and farm, while a field of
            // 29 or more characters leaves 0.
            var maxDefSize = (fNSize - 2 - fldSize) / 2; // space available between separators

            int clientSize = 0;
            if (maxDefSize > 0)
            {
                if (CLIENT.Length <= maxDefSize)
                    clientSize = CLIENT.Length; // space to use
                else
                    clientSize = maxDefSize; // maximum space available
            }

            int farmSize = 0;
            if (maxDefSize > 0)
            {
                if (FARM.Length <= maxDefSize)
                    farmSize = FARM.Length;  // space to use
                else
                    farmSize = maxDefSize;  // maximum space available
            }

            // With field "North Plot", farm "Green Valley Farm" and client "Smith Agro", the
            // result is "NORTH PLOT-Green Vall-Smith Agro", which is exactly 32 characters.
            if (maxDefSize > 0)
            {
                // if CLIENT, FARM or FIELD never use the whole space available, original format maintained 
                fileName = FIELD.Substring(0, fldSize).ToUpperInvariant() + iniSep + FARM.Substring(0, 1).ToUpperInvariant() + FARM.Substring(1, farmSize - 1).ToLowerInvariant() +
                 iniSep + CLIENT.Substring(0, 1).ToUpperInvariant() + CLIENT.Substring(1, clientSize - 1).ToLowerInvariant();
            }
            else
            {
                // When no room is left for client and farm, only the field is used, truncated to
                // 32 characters and capitalised.
                fileName = FIELD.Substring(0, 1).ToUpperInvariant() + FIELD.Substring(1, fldSize - 1).ToLowerInvariant();
            }

            // When the result has no lowercase letter, such as a field-only name "1A", its first
            // character is lowercased, giving "1a"; digits stay unchanged.
            var lowerChars = fileName.Any(char.IsLower);
            if (!lowerChars) // folder Name should have at least one lower character!!!
                fileName = fileName.Substring(0, 1).ToLowerInvariant() + fileName.Substring(1);

            newOutName = fileName;
            return newOutName;

        }

        /// <summary>
        /// Streams the file through MD5 and returns the 16-byte digest without loading the whole
        /// file into memory.
        /// </summary>
        private byte[] CalculaHash(string filename)
        {
            using (var md5 = MD5.Create())
            {
                using (var stream = File.OpenRead(filename))
                {
                    return md5.ComputeHash(stream);
                }
            }
        }
    }

    #region Classe auxiliar ZWLB
    // classe para guardar informações de característica de linha
    internal class ZWLB
    {
        /// <summary>
        /// The shapefile feature that this record describes.
        /// </summary>
        public Feature objeto;     // objeto do shape
        /// <summary>
        /// Distance from this feature to the reference line.
        /// </summary>
        public double distancia;   // distancia com a linha de referência
        /// <summary>
        /// Index of this feature relative to the reference line.
        /// </summary>
        public int posicao;        // posição da linha de referência
        /// <summary>
        /// A second position index kept alongside posicao.
        /// </summary>
        public int posicao2;       // posição 2 da linha de referência (modo antigo)

        /// <summary>
        /// Two coordinates tied to the line, filled only by the six-argument constructor.
        /// </summary>
        public Coordinate P1;       // COORDENADA DA LINHA 1
        public Coordinate P2;       // COORDENADA DA LINHA 2

        // construtor para as shapes de linha
        public ZWLB(Feature feat, double distance, int pos, int pos2)
        {
            // This constructor leaves P1 and P2 unset, so code reading them must handle records
            // built without points.
            objeto = feat;
            distancia = distance;
            posicao = pos;
            posicao2 = pos2;
        }

        // construtor para as shapes de linha com pontos
        public ZWLB(Feature feat, double distance, int pos, int pos2, Coordinate p1, Coordinate p2)
        {
            // Same as the four-argument constructor, but it also stores the two coordinates.
            objeto = feat;
            distancia = distance;
            posicao = pos;
            posicao2 = pos2;
            P1 = p1;
            P2 = p2;
        }
    }
    #endregion Classe auxiliar ZWLB

}
