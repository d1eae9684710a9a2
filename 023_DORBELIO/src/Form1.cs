/*
 * Reads a list of JSON field-operation files and turns each one into polygon shapefiles, one file
 * per UTM zone that its points fall in. Processa drives the whole run on the UI thread. For each
 * input file it sets up ten FeatureSets, one per supported zone, all with the same attribute
 * columns. It then walks the GPS points in order and builds one quadrilateral per pair of
 * consecutive points, as wide as the implement. Each set that received features is reprojected to
 * WGS 84 geographic and saved with a UTF-8 .cpg beside it, and the application then exits. PolarPT
 * supplies the offset geometry; TrataColumns is a standalone column-name cleaner over a
 * FeatureSet's DataTable.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using Newtonsoft.Json;
using Teltano.FieldData;
using Teltano.Utils;
namespace DORBELIO
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// InitializeComponent creates the folder dialog, progress bar and two buttons, and wires
        /// their Click events to button1_Click and btnSair_Click.
        /// </summary>
        public Form1()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returns the point at distance dDis from pPt along angle dAng, in radians measured
        /// counter-clockwise from the +X axis. For example, pPt (100, 200), dAng π/2 and dDis 2
        /// give (100 + 2·cos(π/2), 200 + 2·sin(π/2)) = (100, 202).
        /// </summary>
        public static Coordinate PolarPT(Coordinate pPt, double dAng, double dDis)
        {
            return new Coordinate(pPt.X + dDis * Math.Cos(dAng), pPt.Y + dDis * Math.Sin(dAng));
        }

        /// <summary>
        /// Rewrites the DataTable column names of fs to short ASCII names and numbers any names
        /// that collide. Every column is renamed by position from the newcols list, and only when
        /// at least one cleaned name differs from its original.
        /// </summary>
        private void TrataColunas(FeatureSet fs)
        {

            // Snapshot of the original names; the collision checks further down search this array,
            // not the names being built.
            string[] colnames = new string[fs.DataTable.Columns.Count];
            for (int i = 0; i < fs.DataTable.Columns.Count; i++)
            {
                colnames[i] = fs.DataTable.Columns[i].ColumnName;
            }
            bool changed = false;
            List<string> newcols = new List<string>();
            for (int i = 0; i < colnames.Length; i++)
            {
                // Keeps only ASCII letters, digits, underscore and hyphen. Accented letters and
                // spaces are dropped, so "Área Total" becomes "reaTotal".
                string NOMECOLUNA = Regex.Replace(colnames[i], @"[^A-Za-z0-9_-]", "");

                // A name that cleans down to nothing is not added to newcols, so newcols ends up
                // shorter than the column list.
                if (NOMECOLUNA.Replace(" ", "").Length > 0)
                {
                    bool added = false;
                    // A leading "vr" or "dt" in any case is stripped when something is left after
                    // it. "VRPRODUTIVIDADE" becomes "PRODUTIVIDADE", and added records that a
                    // prefix was removed.
                    if (NOMECOLUNA.Length > 2 && (NOMECOLUNA.ToLowerInvariant().StartsWith("vr") | NOMECOLUNA.ToLowerInvariant().StartsWith("dt")))
                    {
                        NOMECOLUNA = NOMECOLUNA.Substring(2);
                        added = true;
                    }
                    // Names are capped at 11 characters: "PRODUTIVIDADE" becomes "PRODUTIVIDA".
                    if (NOMECOLUNA.Length > 11)
                    {
                        NOMECOLUNA = NOMECOLUNA.Substring(0, 11);
                    }
                    string[] newnames;
                    if (!added)
                    {
                        // Counts the original names that begin with the cleaned name. That count
                        // includes the column itself, so a count above one means another column
                        // shares the stem.
                        newnames = Array.FindAll(colnames, (x) => (x.StartsWith(NOMECOLUNA)));
                    }
                    else
                    {
                        // When a prefix was stripped, names that still carry "VR" or "DT" before
                        // the stem also count as siblings. For "PRODUTIVIDA" this matches
                        // "VRPRODUTIVIDADE" and "DTPRODUTIVIDADE" too.
                        newnames = Array.FindAll(colnames, (x) => (x.StartsWith(NOMECOLUNA) | x.StartsWith("VR" + NOMECOLUNA) | x.StartsWith("DT" + NOMECOLUNA)));
                    }
                    // With siblings, the last character is replaced by a running number taken from
                    // how many already-built names share the shortened stem. Two columns cleaning
                    // to "PRODUTIVIDA" get "PRODUTIVID1" and then "PRODUTIVID2".
                    if (newnames.Length > 1)
                    {
                        if (newnames.Length < 10)
                        {
                            string[] testcols = Array.FindAll(newcols.ToArray(), (x) => (x.StartsWith(NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 1))));
                            NOMECOLUNA = NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 1) + (testcols.Length + 1).ToString();
                        }
                        else
                        {
                            // With ten or more siblings, two characters give way to a zero-padded
                            // two-digit counter, so the eleventh becomes "PRODUTIVI11".
                            string[] testcols = Array.FindAll(newcols.ToArray(), (x) => (x.StartsWith(NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 2))));
                            NOMECOLUNA = NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 2) + (testcols.Length + 1).ToString("00");
                        }
                    }
                    // The cleaned name is passed through StringExtensions.ToUTF8 before it is
                    // stored.
                    newcols.Add(StringExtensions.ToUTF8(NOMECOLUNA));
                    // Any stripped prefix, truncation, numbering or removed character marks the
                    // table as needing a rename.
                    if (NOMECOLUNA != colnames[i])
                    {
                        changed = true;
                    }
                }
            }
            // Renaming goes by index, so newcols[i] must line up with column i of the table.
            if (changed)
            {
                for (int i = 0; i < fs.DataTable.Columns.Count; i++)
                {
                    fs.DataTable.Columns[i].ColumnName = newcols[i];             
                }
            }

        }
        /// <summary>
        /// Runs the full conversion: it reads the list file, asks for an output folder, converts
        /// every listed file, then reports and exits. All work runs synchronously on the UI thread,
        /// so the form does not respond to input until it finishes.
        /// </summary>
        public void Processa()
        {
            // The current culture's decimal separator. Attribute values are written with it in
            // place of '.', so their text follows the local number format.
            string decimalsep = System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator;
            // The list file is read from a fixed path. When it is absent, nothing happens and the
            // form stays open with its buttons enabled.
            if (File.Exists(@"c:\teltano\agrocad\data\ltransfer.txt"))
            {
                string x = "";
                List<string> strFiles = new List<string>();
                // Each line of the list file is taken as a full path to one JSON operation file;
                // empty lines are kept and later skipped by the File.Exists check.
                StreamReader sr = new StreamReader(@"c:\teltano\agrocad\data\ltransfer.txt");
                while ((x = sr.ReadLine()) != null)
                {
                    strFiles.Add(x);
                }
                sr.Close();
                folderBrowserDialog1.Description = "Selecione a pasta para gravsção dos Shapes";
                folderBrowserDialog1.RootFolder = Environment.SpecialFolder.Desktop;
                folderBrowserDialog1.ShowNewFolderButton = true;
                // Cancelling the folder dialog skips all conversion, but the Application.Exit
                // below still runs.
                if (folderBrowserDialog1.ShowDialog() == DialogResult.OK)
                {
                    // Both buttons are disabled so the run cannot be started again or interrupted
                    // from the form.
                    btnSair.Enabled = false;
                    btnCvt.Enabled = false;
                    barrap.Visible = true;
                    // The bar starts at 1 with Maximum equal to file count + 1, and each file adds
                    // one before it is processed. With 3 files, Maximum is 4 and the value goes 2,
                    // 3, 4, reaching the end on the last file.
                    barrap.Maximum = strFiles.Count + 1;
                    barrap.Value = 1;
                    // Update repaints the bar at once; the UI thread is busy for the whole run and
                    // would not repaint on its own.
                    barrap.Update();
                    Cursor.Current = Cursors.WaitCursor;

                    foreach (string file in strFiles)
                    {
                        // The bar advances for every listed path, including paths that are then
                        // skipped as missing.
                        barrap.Value = barrap.Value + 1;
                        barrap.Update();

                        // Paths that do not exist are skipped silently and produce no output.
                        if (File.Exists(file))
                        {

                            // Deserializes the whole file into a FieldOperation holding the header
                            // fields and the SpatiaData point list used below.
                            var operationFromFieldData = JsonConvert.DeserializeObject<FieldOperation>(File.ReadAllText(file));
                           
                            // Builds a single 36-vertex ring around a random longitude/latitude
                            // pair. The MultiPolygon made from it is read only for its
                            // FeatureType, which gives every FeatureSet below a polygon feature
                            // type.
                            Random rnd = new Random();
                            Polygon[] polygons = new Polygon[1];
                            for (int i = 0; i < 1; i++)
                            {
                                Coordinate coordinats = new Coordinate(rnd.NextDouble() * 360 - 180, rnd.NextDouble() * (180) - 90);
                                Coordinate[] coordinates = new Coordinate[36];
                                for (int pol = 0; pol < 36; pol++)
                                {
                                    coordinates[pol] = new Coordinate(coordinats.X + (Math.Cos((pol * 10 * Math.PI) / (10))), (coordinats.Y + ((pol * 10 * Math.PI) / (10))));
                                }
                                // The last vertex is overwritten with a copy of the first, which
                                // closes the ring.
                                coordinates[35] = new Coordinate(coordinates[0].X, coordinates[0].Y);
                                polygons[i] = new Polygon(coordinates);
                            }
                            MultiPolygon multi = new MultiPolygon(polygons);
                            // One FeatureSet per supported UTM zone. The zone string from each
                            // point later picks which set gets its polygon, and each non-empty set
                            // becomes its own shapefile.
                            FeatureSet r15 = new FeatureSet(multi.FeatureType);
                            FeatureSet r16 = new FeatureSet(multi.FeatureType);
                            FeatureSet r17 = new FeatureSet(multi.FeatureType);
                            FeatureSet r17s = new FeatureSet(multi.FeatureType);
                            FeatureSet r18 = new FeatureSet(multi.FeatureType);
                            FeatureSet r19 = new FeatureSet(multi.FeatureType);
                            FeatureSet r20 = new FeatureSet(multi.FeatureType);
                            FeatureSet r21 = new FeatureSet(multi.FeatureType);
                            FeatureSet r22 = new FeatureSet(multi.FeatureType);
                            FeatureSet r23 = new FeatureSet(multi.FeatureType);
                            // The EPSG codes name projected CRSs: 32615–32617 are WGS 84 / UTM
                            // zones 15N–17N, 32717–32720 are WGS 84 / UTM 17S–20S, and 31981–31983
                            // are SIRGAS 2000 / UTM 21S–23S. AuthorityCode is also set explicitly
                            // on each ProjectionInfo.
                            r15.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 32615);
                            r15.Projection.AuthorityCode = 32615;
                            r16.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 32616);
                            r16.Projection.AuthorityCode = 32616;
                            r17.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 32617);
                            r17.Projection.AuthorityCode = 32617;
                            r17s.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 32717);
                            r17s.Projection.AuthorityCode = 32717;
                            r18.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 32718);
                            r18.Projection.AuthorityCode = 32718;
                            r19.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 32719);
                            r19.Projection.AuthorityCode = 32719;
                            r20.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 32720);
                            r20.Projection.AuthorityCode = 32720;
                            r21.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 31981);
                            r21.Projection.AuthorityCode = 31981;
                            r22.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 31982);
                            r22.Projection.AuthorityCode = 31982;
                            r23.Projection = ProjectionInfo.FromAuthorityCode("EPSG", 31983);
                            r23.Projection.AuthorityCode = 31983;

                            // Marks every set as projected. The coordinates added later are UTM
                            // easting/northing, and Reproject uses this source projection before
                            // saving.
                            r15.Projection.IsLatLon = false;
                            r16.Projection.IsLatLon = false;
                            r17.Projection.IsLatLon = false;
                            r17s.Projection.IsLatLon = false;
                            r18.Projection.IsLatLon = false;
                            r19.Projection.IsLatLon = false;
                            r20.Projection.IsLatLon = false;
                            r21.Projection.IsLatLon = false;
                            r22.Projection.IsLatLon = false;
                            r23.Projection.IsLatLon = false;

                            // Column list shared by every set: six fixed header columns come
                            // first, then one column per attribute key. Row filling depends on
                            // this order, with attribute k at index k + 6.
                            List<string> auxColname = new List<string>();
                            auxColname.Add("CLIENTE");
                            auxColname.Add("FAZENDA");
                            auxColname.Add("TALHAO");
                            auxColname.Add("OP_DATA");
                            auxColname.Add("OP_NOME");
                            auxColname.Add("LG_IMPL");
                            // Header values repeated on every row; OP_DATA is later overwritten
                            // with each point's own timestamp.
                            string strCliente = operationFromFieldData.CLIENT;
                            string strFazenda = operationFromFieldData.FARM;
                            string strTalhao = operationFromFieldData.FIELD;
                            string strOp_Data = operationFromFieldData.OP_DATE.ToString();
                            string strOp_Name = operationFromFieldData.OP_NAME;
                            double dblImpleWidth = operationFromFieldData.IMPL_WIDTH;
                            // Attribute columns come from the first point only, upper-cased.
                            // SpatiaData must therefore have at least one element, and every point
                            // must list its attributes in the same order as the first.
                            for (int i = 0; i < operationFromFieldData.SpatiaData[0].atts.Count; i++)
                            {
                                auxColname.Add(operationFromFieldData.SpatiaData[0].atts[i].key.ToUpper());
                            }

                            // Builds the schema of the 15N set; the nine blocks that follow repeat
                            // it exactly for the other zones.
                            DataTable tb15 = r15.DataTable;
                            foreach (string item in auxColname)
                            {
                                // Names starting with "VR" or "LG_" become double columns and all
                                // others string columns. LG_IMPL is double by this rule, and a key
                                // like "VRDOSE" would be too.
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb15.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb15.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            // Same schema for 16N; every set must get identical columns because
                            // rows are filled by the same names regardless of zone.
                            DataTable tb16 = r16.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb16.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb16.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            DataTable tb17n = r17.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb17n.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb17n.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            DataTable tb17 = r17s.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb17.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb17.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            DataTable tb18 = r18.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb18.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb18.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            DataTable tb19 = r19.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb19.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb19.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            DataTable tb20 = r20.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb20.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb20.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            DataTable tb21 = r21.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb21.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb21.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            DataTable tb22 = r22.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb22.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb22.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }

                            DataTable tb23 = r23.DataTable;
                            foreach (string item in auxColname)
                            {
                                if (item.StartsWith("VR") || item.StartsWith("LG_"))
                                {
                                    tb23.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(double));
                                }
                                else
                                {
                                    tb23.Columns.Add(StringExtensions.ToUTF8(item).ToUpper(), typeof(string));
                                }
                            }
                            // Strip-building state. linepts holds the corner points still waiting
                            // for a polygon, up to four at a time (two per GPS point).
                            List<Coordinate> linepts = new List<Coordinate>();
                            // Alternates the order in which each point's two corners are added, so
                            // every group of four corners forms a ring and not a bow-tie.
                            bool invert = false;
                            // Distance and heading to the next point; both keep their previous
                            // value until updated. The last point reuses the distance and heading
                            // computed at the point before it.
                            double distToNext = 0.0;
                            double angToNext = 0.0;

                            // i runs from 1 to Count, so SpatiaData[i - 1] is the current point
                            // and SpatiaData[i] the next one.
                            for (int i = 1; i <= operationFromFieldData.SpatiaData.Count(); i++)
                            {
                                double latpt = operationFromFieldData.SpatiaData[i - 1].latitude;
                                Teltano.FieldData.Point pt = new Teltano.FieldData.Point(operationFromFieldData.SpatiaData[i - 1].longitude, latpt);
                                // Converts the longitude/latitude point to UTM and takes its zone
                                // label, such as "22S", used later to choose the output set.
                                Teltano.FieldData.Point utm = pt.ToUtm();
                                string zone = pt.FindUTMZone();

                                // Only points that have a successor compute a new distance and
                                // heading.
                                if (i < operationFromFieldData.SpatiaData.Count())
                                {
                                    double latpt2 = operationFromFieldData.SpatiaData[i].latitude;
                                    Teltano.FieldData.Point utm2 = (new Teltano.FieldData.Point(operationFromFieldData.SpatiaData[i].longitude, latpt2)).ToUtm();

                                    // Straight-line distance to the next point, computed in UTM
                                    // units.
                                    distToNext = Math.Sqrt(Math.Pow(utm2.X - utm.X, 2) + Math.Pow(utm2.Y - utm.Y, 2));
                                    // The heading is refreshed only when the next point is closer
                                    // than 10. For larger gaps the previous heading is kept, and
                                    // the gap-reset checks further down start a new strip.
                                    if (distToNext < 10)
                                    {
                                        angToNext = Math.Atan2(utm2.Y - utm.Y, utm2.X - utm.X);
                                    }
                                }

                                Coordinate pt1 = new Coordinate(utm.X, utm.Y);
                                // Offsets the point by half the implement width at ±90° from the
                                // heading. With heading 0, width 4 and point (100, 200), ptPrep is
                                // (100, 202) and ptPrev is (100, 198).
                                Coordinate ptPrep = PolarPT(pt1, angToNext + (Math.PI / 2), (dblImpleWidth / 2));
                                Coordinate ptPrev = PolarPT(pt1, angToNext - (Math.PI / 2), (dblImpleWidth / 2));
                                // Point A adds (left A, right A) and point B adds (right B, left
                                // B), giving the ring left A → right A → right B → left B. After
                                // two corners are dropped, point C adds (left C, right C) behind
                                // (right B, left B), which keeps the ring order.
                                if (invert)
                                {
                                    linepts.Add(ptPrev);
                                    linepts.Add(ptPrep);
                                    invert = !invert;
                                }
                                else
                                {
                                    linepts.Add(ptPrep);
                                    linepts.Add(ptPrev);
                                    invert = !invert;
                                }
                                // Four corners means two consecutive points are in hand, and they
                                // become one quadrilateral covering the ground between them.
                                if (linepts.Count == 4)
                                {
                                    Polygon linePoint = new Polygon(linepts.ToArray());
                                    IFeature F = new Feature();
                                    // The polygon goes into the set of the current (later) point's
                                    // zone. A strip that crosses a zone boundary is split between
                                    // two sets.
                                    switch (zone.ToUpper())
                                    {
                                        case "15N": F = r15.AddFeature(linePoint); break;
                                        case "16N": F = r16.AddFeature(linePoint); break;
                                        case "17N": F = r17.AddFeature(linePoint); break;
                                        case "17S": F = r17s.AddFeature(linePoint); break;
                                        case "18S": F = r18.AddFeature(linePoint); break;
                                        case "19S": F = r19.AddFeature(linePoint); break;
                                        case "20S": F = r20.AddFeature(linePoint); break;
                                        case "21S": F = r21.AddFeature(linePoint); break;
                                        case "22S": F = r22.AddFeature(linePoint); break;
                                        case "23S": F = r23.AddFeature(linePoint); break;
                                        // For a zone with no set, no feature is made. All four
                                        // corners are dropped if a gap follows, otherwise only the
                                        // older two, and the loop moves to the next point.
                                        default: linepts.RemoveRange(0, distToNext > 10 ? 4 : 2); continue;
                                    }
                                    // Row values are set between BeginEdit and EndEdit so the row
                                    // is committed once after all fields are written.
                                    F.DataRow.BeginEdit();
                                    F.DataRow["CLIENTE"] = strCliente;
                                    F.DataRow["FAZENDA"] = strFazenda;
                                    F.DataRow["TALHAO"] = strTalhao;
                                    F.DataRow["OP_DATA"] = strOp_Data;
                                    F.DataRow["OP_NOME"] = strOp_Name;
                                    F.DataRow["LG_IMPL"] = dblImpleWidth;
                                    // Attribute k of the current point goes to column auxColname[k
                                    // + 6], skipping the six header columns.
                                    for (int idxAtt = 0; idxAtt < operationFromFieldData.SpatiaData[i-1].atts.Count; idxAtt++)
                                    {
                                        if (operationFromFieldData.SpatiaData[i - 1].atts[idxAtt].value != null)
                                        {
                                              // '.' in the value text is replaced by the culture
                                              // separator read at the start, so "1.5" becomes
                                              // "1,5" under a comma culture.
                                              F.DataRow[auxColname[idxAtt + 6]] = (operationFromFieldData.SpatiaData[i-1].atts[idxAtt].value).Replace(".", decimalsep); 
                                        }
                                        else
                                        {
                                            // A null attribute value is stored as "0".
                                            F.DataRow[auxColname[idxAtt + 6]] = "0";
                                        }
                                        
                                    }
                                    // OP_DATA takes the current point's timestamp, replacing the
                                    // header date. strOp_Data keeps the last value and is reused
                                    // later in the output file names.
                                    strOp_Data = operationFromFieldData.SpatiaData[i-1].timeStamp.ToString();
                                    F.DataRow["OP_DATA"] = strOp_Data;
                                    F.DataRow.EndEdit();
                                    // Drops the older point's two corners and keeps the current
                                    // point's pair, so the next polygon shares an edge with this
                                    // one.
                                    linepts.RemoveAt(0);
                                    linepts.RemoveAt(0);
                                    // A gap above 10 to the next point clears the strip, so no
                                    // polygon bridges the gap.
                                    if (distToNext > 10)
                                    {
                                        linepts.Clear();
                                    }
                                }
                                else if (distToNext > 10)
                                {
                                    // The same gap reset applies when fewer than four corners are
                                    // held, such as on a strip's first point.
                                    linepts.Clear();
                                }
                            }
                            //Salvando shapes
                            if (r15.Features.Count() > 0)
                            {
                                // The file name is client-farm-field-operation-timestamp-zone. The
                                // timestamp is the last one stored in strOp_Data, and the same one
                                // is used for every zone's file.
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-15N.shp";
                                // Slashes and colons, as found in date and time text, become
                                // hyphens so the name is a valid single file name.
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r15.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                // When Database.TreatColumns returns true, its returned names
                                // replace the table's columns by position, before anything is
                                // saved.
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r15.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                // Reprojection to WGS 84 geographic happens just before saving, so
                                // the shapefile holds longitude/latitude and not the zone's UTM
                                // coordinates.
                                r15.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                // SaveAs is given true as its second argument and writes into the
                                // chosen folder under the built name.
                                r15.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                // A .cpg file with the same base name states the code page of the
                                // attribute table.
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-15N.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    // The single line "UTF-8" names the encoding for programs that
                                    // read the .cpg.
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            // Zone 16N goes through the same rename, reproject, save and .cpg
                            // steps as 15N.
                            if (r16.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-16N.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r16.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r16.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r16.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                r16.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-16N.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            // Zone 17N, same steps; its output set is r17.
                            if (r17.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-17N.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r17.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r17.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r17.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                r17.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-17N.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            // Southern zone 17S uses r17s with its own "-17S" suffix.
                            if (r17s.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-17S.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r17s.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r17s.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r17s.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                r17s.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-17S.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            // Zone 18S, same steps as above.
                            if (r18.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-18S.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r18.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r18.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r18.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                r18.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-18S.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            if (r19.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-19S.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r19.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r19.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r19.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                r19.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-19S.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            if (r20.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-20S.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r20.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r20.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r20.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                r20.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-20S.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            // Zones 21S–23S use the SIRGAS 2000 sets and go through the same
                            // steps.
                            if (r21.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-21S.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r21.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r21.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r21.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                r21.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-21S.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            if (r22.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-22S.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r22.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r22.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r22.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                r22.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);
                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-22S.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            // The last zone, 23S; after it the loop moves to the next listed file.
                            if (r23.Features.Count() > 0)
                            {
                                string nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-23S.shp";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                List<string> oldcols = new List<string>();
                                List<string> newcols = new List<string>();
                                foreach (DataColumn column in r23.DataTable.Columns)
                                {
                                    oldcols.Add(column.ToString());
                                }
                                if (Database.TreatColumns(oldcols.ToArray(), out newcols))
                                {
                                    for (int i = 0; i < newcols.Count; i++)
                                    {
                                        r23.DataTable.Columns[i].ColumnName = newcols[i];
                                    }
                                }
                                r23.Reproject(KnownCoordinateSystems.Geographic.World.WGS1984);
                                // Saving writes the shapefile, and the .cpg written next must
                                // share its base name.
                                r23.SaveAs(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl, true);

                                nomeCompl = strCliente + "-" + strFazenda + "-" + strTalhao + "-" + strOp_Name + "-" + strOp_Data + "-23S.cpg";
                                nomeCompl = nomeCompl.Replace("/", "-").Replace(":", "-");
                                using (StreamWriter sw = new StreamWriter(folderBrowserDialog1.SelectedPath + @"\" + nomeCompl))
                                {
                                    sw.WriteLine("UTF-8");
                                    sw.Close();
                                }
                            }
                            
                        }
                        
                    }
                    // Reached only after every listed file has been processed; the cursor is reset
                    // before the completion message.
                    Cursor.Current = Cursors.Default;
                    MessageBox.Show("Processamento Finalizado!");
                }
                // Exits whether the folder dialog was confirmed or cancelled, so a run ends the
                // application either way.
                Application.Exit();
            }
        }

        private void Form1_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Handler for the convert button, wired in InitializeComponent; it runs the whole
        /// conversion synchronously.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            Processa();
        }

        /// <summary>
        /// Handler for the exit button. The button is disabled while a run is in progress, so it
        /// can only close the form before or without a conversion.
        /// </summary>
        private void btnSair_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }
    }
}
