/*
 * Finds the direction of parallel straight lines that best fits a Civil 3D TIN surface, and adds
 * several drawing commands. Command k0771 runs SELSURFACE, which either takes a selected surface
 * or builds a temporary surface named "PARTIAL" clipped to a selected polyline, and then opens the
 * dialog. Execute runs Oti (line lengths for each angle) and sloTri (slope-band area shares for
 * each angle), keeps their results in static lists and calls RELATORIO_LINHAS to fill and
 * highlight the grid. Drawing a row calls desLinhas; the grid can also go to a drawing table, a
 * CSV file or a polar graph, and the parameters are saved as one ';'-separated line. The static
 * fields surfaceId, acSSet and the RES_ lists carry state between the command instance and each
 * new dialog, and they outlive the dialog. The other commands change contour intervals, restyle a
 * surface, join points into polylines and list coordinate systems.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Npgsql;
using OSGeo.MapGuide;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using MELROVAN.Properties;
using v = Autodesk.Civil;
using vdb = Autodesk.Civil.DatabaseServices;
using acadApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace MELROVAN
{
    public partial class Form2 : System.Windows.Forms.Form
    {
        /// <summary>
        /// One row per sampled angle, written by Oti: [angle in degrees, summed length of all line
        /// runs, mean run length, number of runs]. Because it is static it survives the dialog, so
        /// Form2_Load can rebuild the grid from an earlier run. SELSURFACE also treats a non-empty
        /// list as "reuse the previous selection".
        /// </summary>
        public static List<List<double>> RES_OTI = new List<List<double>>();
        /// <summary>
        /// In SELSURFACE this holds the selected entity first and is then reused for the id of the
        /// new "PARTIAL" surface.
        /// </summary>
        public ObjectId OBJOTTI;
        /// <summary>
        /// The "PARTIAL" surface opened for write inside SELSURFACE's transaction; the reference is
        /// only meaningful while that transaction is open.
        /// </summary>
        public vdb.TinSurface TINSURF;
        /// <summary>
        /// Length-weighted mean grade (%) along each angle's central line, built by Oti with the
        /// same index as RES_OTI; 999 marks an angle whose computation threw.
        /// </summary>
        public static List<double> RES_SLP = new List<double>();

        /// <summary>
        /// One row per angle, written by sloTri: the area percentage in each slope band (one more
        /// entry than there are thresholds), then the share at or below the maximum slope, then the
        /// share above it. RELATORIO_LINHAS indexes it row by row alongside RES_OTI and RES_SLP, so
        /// all three lists must have the same length.
        /// </summary>
        public static List<List<double>> RES_SLO = new List<List<double>>();
        /// <summary>
        /// The last selection made in SELSURFACE. It is static so that a later call with results
        /// already present can reuse it without prompting again.
        /// </summary>
        public static SelectionSet acSSet;
        /// <summary>
        /// The surface that every analysis and drawing step reads. SELSURFACE sets it; Oti, sloTri
        /// and button1_Click replace it with the first surface in the document when it no longer
        /// appears among the document's surfaces.
        /// </summary>
        public static ObjectId surfaceId;
        /// <summary>
        /// The largest and smallest total line lengths found in RES_OTI, set by RELATORIO_LINHAS;
        /// CriaGra scales its second curve between them.
        /// </summary>
        public double vMAXLEN;
        public double vMINLEN;

        /// <summary>
        /// Looks a text up in the Idioma resources for Program.myCulture and builds a new
        /// ResourceManager on every call.
        /// </summary>
        public string TXT(string ID)
        {
            System.Resources.ResourceManager rm = new System.Resources.ResourceManager("MELROVAN.Idioma", typeof(Idioma).Assembly);
            return rm.GetString(ID, Program.myCulture);
        }
        public Form2()
        {
            InitializeComponent();

            // The translation table is loaded before any of the TXT lookups below.
            AGK_Translation_Loader.I18n.Load();

            this.Text = AGK_Translation_Loader.I18n.TXT("@f2_Form2");
            label1.Text = AGK_Translation_Loader.I18n.TXT("@f2_label1");
            label2.Text = AGK_Translation_Loader.I18n.TXT("@f2_label2");
            label3.Text = AGK_Translation_Loader.I18n.TXT("@f2_label3");
            label4.Text = AGK_Translation_Loader.I18n.TXT("@f2_label4");
            lblVSpacing.Text = AGK_Translation_Loader.I18n.TXT("@f2_lblVSpacing");
            button1.Text = AGK_Translation_Loader.I18n.TXT("@f2_button1");
            txtProgress.Text = AGK_Translation_Loader.I18n.TXT("@f2_txtProgress");
            button4.Text = AGK_Translation_Loader.I18n.TXT("@f2_button4");
            btnCollapseExpand.Text = AGK_Translation_Loader.I18n.TXT("@f2_btnCollapseExpand");
            button2.Text = AGK_Translation_Loader.I18n.TXT("@f2_button2");
            chkTheme.Text = AGK_Translation_Loader.I18n.TXT("@f2_chkTheme");
            btnGraph.Text = AGK_Translation_Loader.I18n.TXT("@f2_btnGraph");
            btnTable.Text = AGK_Translation_Loader.I18n.TXT("@f2_btnTable");
            btnExport.Text = AGK_Translation_Loader.I18n.TXT("@f2_btnExport");
            button3.Text = AGK_Translation_Loader.I18n.TXT("@f2_button3");
            btnSalvar.Text = AGK_Translation_Loader.I18n.TXT("@f2_btnSalvar");
            btnCarregar.Text = AGK_Translation_Loader.I18n.TXT("@f2_btnCarregar");
            btnPadrao.Text = AGK_Translation_Loader.I18n.TXT("@f2_btnPadrao");
            button5.Text = AGK_Translation_Loader.I18n.TXT("@f2_button5");
        }

        /// <summary>
        /// Asks for a new minor contour interval and hands it to AlteraDV; any exception from the
        /// prompt or the restyling is swallowed, so a failure ends the command silently.
        /// </summary>
        [CommandMethod("AGKALTDV", CommandFlags.Modal)]
        public void AGKDVU()
        {
            try
            {
                Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
                PromptDoubleOptions pintOpt = new PromptDoubleOptions(AGK_Translation_Loader.I18n.TXT("@cmd_string11"));
                // The prompt shows 1 as its default, and an empty answer is not accepted.
                pintOpt.DefaultValue = 1;
                pintOpt.AllowNone = false;
                PromptDoubleResult pintlocalRes = ed.GetDouble(pintOpt);
                if (pintlocalRes.Status == PromptStatus.OK)
                {
                    AlteraDV(pintlocalRes.Value);
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Applies a new minor contour interval to the first surface in the document through the
        /// "TERRENO" style, keeping the existing ratio of major to minor interval. Nothing happens
        /// when the drawing has no surfaces.
        /// </summary>
        public static void AlteraDV(double MINORINT)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            CivilDocument cDoc = CivilApplication.ActiveDocument;

            ObjectIdCollection surfacesId = cDoc.GetSurfaceIds();
            if (surfacesId.Count > 0)
            {
                // Only the first id that GetSurfaceIds returns is restyled, whatever the number of
                // surfaces.
                ObjectId SS = surfacesId[0];
                using (Transaction tr = doc.TransactionManager.StartTransaction())
                {
                    vdb.TinSurface surface = tr.GetObject(SS, OpenMode.ForWrite) as vdb.TinSurface;
                    ObjectId surfaceStyleId = new ObjectId();
                    // The "TERRENO" style is reused when it exists and is created under that name
                    // otherwise, so the steps below always work on a style with that name.
                    if (cDoc.Styles.SurfaceStyles.Contains("TERRENO"))
                    {
                        surfaceStyleId = cDoc.Styles.SurfaceStyles["TERRENO"];
                    }
                    else if (!cDoc.Styles.SurfaceStyles.Contains("TERRENO"))
                    {
                        cDoc.Styles.SurfaceStyles.Add("TERRENO");
                        surfaceStyleId = cDoc.Styles.SurfaceStyles["TERRENO"];
                    }

                    SurfaceStyle surfaceStyle = surfaceStyleId.GetObject(OpenMode.ForWrite) as SurfaceStyle;
                    surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = true;
                    surfaceStyle.ContourStyle.BaseElevationInterval = 0;
                    // The major interval is recomputed from the old ratio before the minor
                    // interval changes. Example: major 10, minor 2 and MINORINT 1 give (10 / 2) ×
                    // 1 = 5, so there are still five minor contours per major contour. Swapping
                    // this line with the next would divide by the new minor value instead.
                    surfaceStyle.ContourStyle.MajorContourInterval = (surfaceStyle.ContourStyle.MajorContourInterval / surfaceStyle.ContourStyle.MinorContourInterval) * MINORINT;
                    surfaceStyle.ContourStyle.MinorContourInterval = MINORINT;
                    surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = true;
                    surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = true;
                    surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = true;
                    // The surface is switched to the style and rebuilt inside the same transaction
                    // so that the new contours show once it commits.
                    surface.StyleId = surfaceStyleId;
                    surface.Rebuild();
                    tr.Commit();
                }
            }
        }
        /// <summary>
        /// Asks the user to pick a TIN surface and applies a fixed contour and boundary setup to
        /// the "Standard" style. It then uses the ten flags to choose which display components are
        /// visible and gives that style to the surface. A cancelled pick returns before any
        /// transaction starts.
        /// </summary>
        public static void ModifyTheFurface(
                bool T1
            , bool T2
            , bool T3
            , bool T4
            , bool T5
            , bool T6
            , bool T7
            , bool T8
            , bool T9
            , bool T10
            )
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;

            PromptEntityOptions entityOptions = new PromptEntityOptions("\nSelecione a superfície");
            entityOptions.SetRejectMessage("\nSelecione");
            // The true argument limits the pick to TinSurface objects exactly, and the reject
            // message is shown for anything else.
            entityOptions.AddAllowedClass(typeof(TinSurface), true);
            PromptEntityResult entityResult = ed.GetEntity(entityOptions);
            if (entityResult.Status != PromptStatus.OK)
            {
                return;
            }

            ObjectId _SELSURF = entityResult.ObjectId;
            using (Transaction tr = doc.TransactionManager.StartTransaction())
            {
                v.ApplicationServices.CivilDocument cDoc = CivilApplication.ActiveDocument;
                vdb.TinSurface surface = tr.GetObject(_SELSURF, OpenMode.ForWrite) as vdb.TinSurface;
                ObjectId surfaceStyleId = new ObjectId();
                if (cDoc.Styles.SurfaceStyles.Contains("Standard"))
                {
                    surfaceStyleId = cDoc.Styles.SurfaceStyles["Standard"];
                }
                else if (!cDoc.Styles.SurfaceStyles.Contains("Standard"))
                {
                    cDoc.Styles.SurfaceStyles.Add("Standard");
                    surfaceStyleId = cDoc.Styles.SurfaceStyles["Standard"];
                }

                // The settings below are written to the shared "Standard" style, so every surface
                // that uses that style changes too, not only the one that was picked.
                SurfaceStyle surfaceStyle = surfaceStyleId.GetObject(OpenMode.ForWrite) as SurfaceStyle;
                // Contours are smoothed by adding vertices with factor 10, and the fixed
                // major/minor intervals of 10 and 2 replace whatever the style had before.
                surfaceStyle.ContourStyle.SmoothContours = true;
                surfaceStyle.ContourStyle.SmoothingType = ContourSmoothingType.AddVertices;
                surfaceStyle.ContourStyle.SmoothingFactor = 10;
                surfaceStyle.ContourStyle.MajorContourColorScheme = ColorSchemeType.Black;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Color = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 191, 0);
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Layer = "0";
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).LinetypeScale = 0.4;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Color = Autodesk.AutoCAD.Colors.Color.FromRgb(165, 145, 82);
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Layer = "0";
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).LinetypeScale = 0.1;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = true;
                surfaceStyle.ContourStyle.BaseElevationInterval = 0;
                surfaceStyle.ContourStyle.MajorContourInterval = 10;
                surfaceStyle.ContourStyle.MinorContourInterval = 2;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = true;
                // T1 is applied last, so it overrides the earlier lines that made major and minor
                // contours visible; false hides both kinds.
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = T1;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = T1;
                // The exterior boundary is always shown and interior boundaries are always hidden,
                // whatever the flags.
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Boundary).Visible = true;
                surfaceStyle.BoundaryStyle.DisplayExteriorBoundaries = true;
                surfaceStyle.BoundaryStyle.DisplayInteriorBoundaries = false;
                // T2 to T10 switch, in order, user contours, directions, elevations, slopes, slope
                // arrows, watersheds, grid, points and triangles.
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = T2;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = T3;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = T4;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = T5;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = T6;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = T7;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Gridded).Visible = T8;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Points).Visible = T9;
                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = T10;

                surface.StyleId = surfaceStyleId;
                surface.Rebuild();
                // When watersheds are shown, the watershed data collection is read from the
                // surface analysis and written straight back unchanged.
                if (T7)
                {
                    SurfaceAnalysis surfAnalysis = surface.Analysis;

                    SurfaceAnalysisWatershedDataCollection surfWaterBoundaryColl =
                    surfAnalysis.GetWatershedData();

                    surfAnalysis.SetWatershedData(surfWaterBoundaryColl);
                }
                tr.Commit();

                // After the commit the editor refreshes the screen and synchronises the tiled
                // viewports in both directions.
                ed.UpdateScreen();
                ed.UpdateTiledViewportsFromDatabase();
                ed.UpdateTiledViewportsInDatabase();
            }
        }

        /// <summary>
        /// Restyles a picked surface so that only its watersheds (T7) show, on top of the fixed
        /// boundary display; contours are hidden because T1 is false.
        /// </summary>
        [CommandMethod("MyGroup", "MyCommand", "MyCommandLocal", CommandFlags.Modal)]
        public void MyCommand()
        {
            ModifyTheFurface
                (false
                ,false
                ,false
                ,false
                ,false
                ,false
                ,true
                ,false
                ,false
                ,false
                );
        }


        /// <summary>
        /// Opens the optimisation dialog. The typed text must match a fixed string, and only then
        /// does SELSURFACE run; the dialog opens only when SELSURFACE returns 1.
        /// </summary>
        [CommandMethod("k0771")]
        public void otti()
        {
            Autodesk.Civil.ApplicationServices.CivilDocument cDoc = CivilApplication.ActiveDocument;
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            PromptStringOptions ps = new PromptStringOptions("\nAccess Nr: ");
            ps.AllowSpaces = false;
            // The && stops evaluation early, so a wrong entry skips the selection and its
            // "PARTIAL" cleanup completely.
            if (doc.Editor.GetString(ps).StringResult == "phNSJC" && SELSURFACE() == 1)
            {
                // The dialog is a different Form2 instance from the one running this command, so
                // only the static fields set by SELSURFACE (surfaceId, acSSet, the RES_ lists)
                // reach it. ShowModalDialog blocks until the dialog closes.
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(new Form2());
            }
        }

        /// <summary>
        /// Chooses the surface to analyse and stores it in surfaceId. A selected TinSurface is used
        /// directly. A selected Polyline becomes the clip boundary of a new "PARTIAL" surface,
        /// built from the vertices of the first surface it lies on, or from the polyline's own
        /// vertices when it lies on none. It returns 0 only when an exception is caught; any other
        /// path, including a selection that is neither kind of object, returns 1.
        /// </summary>
        public int SELSURFACE()
        {
            // Starts at 1, and only the catch below changes it.
            int rr = 1;
            v.ApplicationServices.CivilDocument cDocdo = CivilApplication.ActiveDocument;
            Autodesk.AutoCAD.ApplicationServices.Document docdo = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            // Start a transaction
            using (Transaction tr = docdo.TransactionManager.StartTransaction())
            {
                try
                {
                    //DELETA OS PARCIAIS
                    ObjectIdCollection surfacesId = new ObjectIdCollection();
                    // Every surface named "PARTIAL" is erased first, so at most one copy exists
                    // after this call.
                    surfacesId = cDocdo.GetSurfaceIds();
                    for (var i = 0; i < surfacesId.Count; i++)
                    {
                        vdb.TinSurface oTinSurface = tr.GetObject(surfacesId[i], OpenMode.ForWrite) as vdb.TinSurface;
                        if (oTinSurface != null)
                        {
                            if (oTinSurface.Name == "PARTIAL") { oTinSurface.Erase(); }
                        }
                    }



                    // When results are already present, no prompt is shown and the previous
                    // selection in acSSet is reused. button5_Click empties RES_OTI before calling
                    // here so that a new selection is asked for.
                    if (RES_OTI.Count == 0)     //SE FOR APENAS PARA REDESENHAR AS LINHAS NÃO PRECISA SELECIONAR NADA
                    {
                        PromptSelectionResult teste = docdo.Editor.GetSelection();
                        if (teste.Status == PromptStatus.OK)
                        {
                            acSSet = teste.Value;
                        }
                    }

                    // When nothing was ever selected, acSSet is still null, this line throws and
                    // the catch returns 0.
                    if (acSSet.Count > 0)
                    {
                        // Only the first selected object is used, whatever the number selected.
                        SelectedObject acSSObj = acSSet[0];

                        // A missing first entry leads to one more selection prompt.
                        if (acSSObj == null)
                        {
                            PromptSelectionResult teste = docdo.Editor.GetSelection();
                            if (teste.Status == PromptStatus.OK)
                            {
                                acSSet = teste.Value;
                                acSSObj = acSSet[0];
                            }
                        }

                        if (acSSObj != null)
                        {
                            Autodesk.AutoCAD.DatabaseServices.Entity entity = tr.GetObject(acSSObj.ObjectId, OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.Entity;
                            if (entity != null)
                            {
                                OBJOTTI = entity.ObjectId;
                                Autodesk.AutoCAD.DatabaseServices.DBObject obj = tr.GetObject(OBJOTTI, OpenMode.ForRead);
                                // Polyline branch: the vertices are gathered in order, including
                                // their Z, for use as the boundary and as fallback surface points.
                                if (obj is Autodesk.AutoCAD.DatabaseServices.Polyline)
                                {
                                    Autodesk.AutoCAD.DatabaseServices.Polyline myPolyline =
                                                   tr.GetObject(OBJOTTI, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Polyline;
                                    int numberOfVertices = myPolyline.NumberOfVertices;
                                    Point3dCollection poly2dVertices = new Point3dCollection();
                                    for (var k = 0; k < numberOfVertices; k++)
                                    {
                                        Point3d pt = myPolyline.GetPoint3dAt(k);
                                        poly2dVertices.Add(pt);
                                    }

                                    // TT records whether some existing surface could be sampled
                                    // along the polyline.
                                    bool TT = false;
                                    ObjectId ssurfac = ObjectId.Null;
                                    surfacesId = cDocdo.GetSurfaceIds();
                                    for (var i = 0; i < surfacesId.Count; i++)
                                    {
                                        vdb.TinSurface oTinSurface = tr.GetObject(surfacesId[i], OpenMode.ForRead) as vdb.TinSurface;
                                        if (oTinSurface != null)
                                        {
                                            try
                                            {
                                                Point3dCollection uk = new Point3dCollection();
                                                uk = oTinSurface.SampleElevations(myPolyline.ObjectId);
                                                // The first surface that returns any samples wins. A
                                                // surface whose sampling throws is skipped by the
                                                // empty catch.
                                                if (uk.Count > 0) { TT = true; ssurfac = oTinSurface.ObjectId; break; }
                                            }
                                            catch
                                            {
                                            }
                                        }
                                    }

                                    // The new surface takes the "TERRENO" style, which AlteraDV
                                    // creates when it is missing.
                                    ObjectId TerrenoStyleId = cDocdo.Styles.SurfaceStyles["TERRENO"];
                                    // OBJOTTI is overwritten here, so from now on it names the new
                                    // surface instead of the polyline.
                                    OBJOTTI = TinSurface.Create("PARTIAL", TerrenoStyleId);
                                    // When a covering surface was found, every one of its vertices
                                    // is copied, and the clip boundary added below trims the copy
                                    // to the polyline's area.
                                    if (TT == true)
                                    {
                                        vdb.TinSurfaceVertexCollection abb = (tr.GetObject(ssurfac, OpenMode.ForRead) as vdb.TinSurface).Vertices;
                                        TINSURF = (TinSurface)tr.GetObject(OBJOTTI, OpenMode.ForWrite);
                                        Point3dCollection PPP = new Point3dCollection();
                                        foreach (vdb.TinSurfaceVertex vertex in abb)
                                        {
                                            PPP.Add(vertex.Location);
                                        }
                                        TINSURF.AddVertices(PPP);
                                    }
                                    else
                                    {
                                        TINSURF = (TinSurface)tr.GetObject(OBJOTTI, OpenMode.ForWrite);
                                        // With no covering surface, only the polyline's own
                                        // vertices (with their Z) define the triangulation.
                                        TINSURF.AddVertices(poly2dVertices);
                                    }
                                    // The polyline becomes a DataClip boundary with mid-ordinate
                                    // distance 100 and the non-destructive breakline option turned
                                    // on. Oti later measures its extents to size the test lines.
                                    TINSURF.BoundariesDefinition.AddBoundaries(poly2dVertices, 100, v.SurfaceBoundaryType.DataClip, true);
                                    surfaceId = TINSURF.ObjectId;
                                    rr = 1;


                                }
                                else if (obj is TinSurface)
                                {
                                    // A selected TIN surface is analysed as it is, and no
                                    // "PARTIAL" copy is made.
                                    surfaceId = obj.ObjectId;
                                    rr = 1;
                                }

                            }
                        }
                    }

                    // The commit runs on every path that did not throw, so the erasures and the
                    // new surface are both kept.
                    tr.Commit();
                }
                catch
                {
                    // Any exception, including one thrown by the erasure loop, rolls back the
                    // whole transaction when it is disposed, and the result is 0.
                    rr = 0;
                }
            }
            return rr;
        }
        #region COORDINATE SYSTEMS
        
        /// <summary>
        /// Writes two text files from the MapGuide coordinate system catalog: every datum with its
        /// codes and descriptive fields, and every coordinate system with its code and datum. The
        /// output paths are fixed, and the writers are closed explicitly after each loop.
        /// </summary>
        [CommandMethod("csysl")]
        public static void csyslist()
        {
            Autodesk.AutoCAD.ApplicationServices.Document uedoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor edd = uedoc.Editor;
            // The catalog supplies both the coordinate system dictionary and the datum dictionary;
            // each enumeration is read in one NextName call sized to its dictionary.
            MgCoordinateSystemCatalog cat = new MgCoordinateSystemFactory().GetCatalog();
            MgCoordinateSystemDictionary dict = cat.GetCoordinateSystemDictionary();
            MgCoordinateSystemEnum csenum = dict.GetEnum();
            MgCoordinateSystemDatumDictionary datdict = cat.GetDatumDictionary();
            MgCoordinateSystemEnum datenum = datdict.GetEnum();
            int datmax = datdict.GetSize();

            //////////////////
            // DATUM EXPORT //
            //////////////////
            StreamWriter dat = new StreamWriter(@"c:\teltano\agrocad\data\DATUMS.txt");
            // The file begins with the count of datums, so a reader knows the number of entries
            // that follow.
            dat.WriteLine("Datum Count : " + datmax);
            dat.WriteLine("-------------------------------------------------");
            // All datum names are fetched in one batch, and the loop then looks each name up again
            // to read its details.
            MgStringCollection datmgstcol = datenum.NextName(datmax);
            string datn = null;
            MgCoordinateSystemDatum datmgd = null;
            for (int i = 0; i < datmax; i++)
            {
                datn = datmgstcol.GetItem(i);
                datmgd = datdict.GetDatum(datn);
                // Each datum becomes a block of seven labelled lines followed by a separator line.
                dat.WriteLine("EPSG CODE: " + datmgd.GetEpsgCode());
                dat.WriteLine("AUTODESK CODE: " + datmgd.GetDtCode());
                dat.WriteLine("DESCRIPTION: " + datmgd.GetDescription());
                dat.WriteLine("ELLIPSOID: " + datmgd.GetEllipsoid());
                dat.WriteLine("COUNTRY OR STATE: " + datmgd.GetCountryOrState());
                dat.WriteLine("LOCATION: " + datmgd.GetLocation());
                dat.WriteLine("SOURCE: " + datmgd.GetSource());
                dat.WriteLine("-------------------------------------------------");
            }
            dat.Close();

            //////////////////
            // COORD EXPORT //
            //////////////////
            int max = dict.GetSize();
            StreamWriter cs = new StreamWriter(@"c:\teltano\agrocad\data\COORDINATE SYSTEMS.txt");
            // The coordinate system file uses the same layout: a count line first, then one block
            // per entry.
            cs.WriteLine("Coordinate System Count : " + max);
            cs.WriteLine("-------------------------------------------------");
            MgStringCollection mgstcol = csenum.NextName(max);
            string n = null;
            MgCoordinateSystem mgcs = null;
            for (int i = 0; i < max; i++)
            {
                n = mgstcol.GetItem(i);
                mgcs = dict.GetCoordinateSystem(n);
                cs.WriteLine("Coordinate System Name : " + n + "  CS Code :  " + mgcs.CsCode);
                // The datum and its description come from a second lookup of the system by its CS
                // code, not from the object fetched by name.
                cs.WriteLine("Datum: " + dict.GetCoordinateSystem(mgcs.CsCode).Datum + " (" + dict.GetCoordinateSystem(mgcs.CsCode).DatumDescription + ")");
                cs.WriteLine("-------------------------------------------------");
            }
            cs.Close();


        }

        
        #endregion



        /// <summary>
        /// Joins selected points into 2D or 3D polylines, starting a new polyline wherever two
        /// consecutive points are farther apart in plan than a typed distance. The command runs
        /// only after a fixed entry string is matched. Any exception aborts the transaction.
        /// </summary>
        [CommandMethod("k116")]
        public static void lig()
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = doc.Database;
            Editor ed = doc.Editor;
            PromptStringOptions ps = new PromptStringOptions("\nAccess Nr: ");
            ps.AllowSpaces = false;
            // A non-matching entry ends the command without any further prompt.
            if (doc.Editor.GetString(ps).StringResult == "phNSJC")
            {
                using (Transaction acTrans = doc.Database.TransactionManager.StartTransaction())
                {
                    try
                    {
                        List<List<Point3d>> ALLPOINTS = new List<List<Point3d>>();
                        Autodesk.AutoCAD.DatabaseServices.TypedValue[] acTypAry = new Autodesk.AutoCAD.DatabaseServices.TypedValue[1];
                        acTypAry.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)DxfCode.Start, "POINT"), 0);
                        SelectionFilter filter = new SelectionFilter(acTypAry);
                        // A pre-selection is used as it is; the POINT filter applies only to the
                        // prompt below, which runs when there is none.
                        PromptSelectionResult selResult = ed.SelectImplied();
                        if (selResult.Status != PromptStatus.OK)
                        {

                            PromptSelectionOptions pso = new PromptSelectionOptions();
                            pso.MessageForAdding = AGK_Translation_Loader.I18n.TXT("@lgsel_str1");
                            // The filter keeps only POINT entities in the prompted selection.
                            selResult = ed.GetSelection(pso, filter);
                        }
                        Point3dCollection pts = new Point3dCollection();
                        if (selResult.Status == PromptStatus.OK)
                        {
                            // The distance must be positive and non-zero; arbitrary input is
                            // allowed.
                            PromptDistanceOptions pdo = new PromptDistanceOptions(AGK_Translation_Loader.I18n.TXT("@lgsel_str2"));
                            pdo.AllowNegative = false;
                            pdo.AllowNone = false;
                            pdo.AllowZero = false;
                            pdo.AllowArbitraryInput = true;
                            PromptDoubleResult dtResult = doc.Editor.GetDistance(pdo);
                            double DIST = dtResult.Value;
                            if (dtResult.Status == PromptStatus.OK)
                            {
                                // 2D or 3D selects the polyline kind passed to CriaPoly2D3D.
                                PromptKeywordOptions pipt = new PromptKeywordOptions("")
                                {
                                    Message = AGK_Translation_Loader.I18n.TXT("@lgsel_str3"),
                                    Keywords = { "2D", "3D" },
                                    AllowNone = false
                                };
                                PromptResult US = doc.Editor.GetKeywords(pipt);
                                if (US.Status == PromptStatus.OK)
                                {
                                    List<Point3d> pts2 = new List<Point3d>();

                                    DBPoint myPoint2, myPoint1;
                                    myPoint1 = new DBPoint();
                                    myPoint2 = new DBPoint();
                                    // Points are grouped in selection order, not sorted by
                                    // position. Example with points at x = 0, 1, 2, 10, 11 and
                                    // distance 5: the gap from 2 to 10 closes the group [0, 1, 2],
                                    // and the last step leaves [10] open, so the check after the
                                    // loop adds 11 and gives [10, 11].
                                    for (int i = 0; i < selResult.Value.Count; i++)
                                    {
                                        if (i > 0)
                                        {
                                            myPoint1 = (DBPoint)(acTrans.GetObject(selResult.Value[i - 1].ObjectId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Entity);
                                            myPoint2 = (DBPoint)(acTrans.GetObject(selResult.Value[i].ObjectId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Entity);
                                            // Only the X and Y offsets are compared with the
                                            // distance, so height differences never split a group.
                                            if (Math.Sqrt(Math.Pow(myPoint1.Position.X - myPoint2.Position.X, 2) + Math.Pow(myPoint1.Position.Y - myPoint2.Position.Y, 2)) <= DIST)
                                            {
                                                pts2.Add(new Point3d(myPoint1.Position.X, myPoint1.Position.Y, myPoint1.Position.Z));

                                            }
                                            else
                                            {
                                                pts2.Add(new Point3d(myPoint1.Position.X, myPoint1.Position.Y, myPoint1.Position.Z));
                                                ALLPOINTS.Add(pts2);
                                                pts2 = new List<Point3d>();
                                            }
                                        }
                                    }
                                    // The open group receives the last point. When the final gap
                                    // was a break, this group is empty and the last point forms no
                                    // polyline.
                                    if (pts2.Count > 0)
                                    {
                                        pts2.Add(new Point3d(myPoint2.Position.X, myPoint2.Position.Y, myPoint2.Position.Z));   //ULTIMO PONTO
                                        ALLPOINTS.Add(pts2);
                                        pts2 = new List<Point3d>();
                                    }
                                    foreach (List<Point3d> ponss in ALLPOINTS)
                                    {
                                        // Single-point groups are skipped, so every polyline drawn
                                        // has at least two vertices.
                                        if (ponss.Count > 1)
                                        {
                                            if (US.StringResult == "2D")
                                            {
                                                CriaPoly2D3D(ponss, 2);
                                            }
                                            else
                                            {
                                                CriaPoly2D3D(ponss, 3);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        acTrans.Commit();
                    }
                    catch
                    {
                        acTrans.Abort();
                    }
                }
            }
        }
        /// <summary>
        /// Adds one polyline through the given points to model space. TIPO 2 gives a planar
        /// Polyline that keeps only X and Y; any other value gives a Polyline3d that keeps Z.
        /// </summary>
        public static void CriaPoly2D3D(List<Point3d> LPTS, int TIPO)
        {
            Autodesk.AutoCAD.DatabaseServices.Database EqDb = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            // Runs in its own transaction, which is nested inside lig's transaction when called
            // from there.
            using (Autodesk.AutoCAD.DatabaseServices.Transaction tr = EqDb.TransactionManager.StartTransaction())
            {
                //Abre as tabelas de blocos para leitura
                Autodesk.AutoCAD.DatabaseServices.BlockTable bt = tr.GetObject(EqDb.BlockTableId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.BlockTable;

                //Abre para escrita o Layout Model Space 
                Autodesk.AutoCAD.DatabaseServices.BlockTableRecord btr = tr.GetObject(bt[Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.BlockTableRecord;

                if (TIPO == 2)
                {
                    //Cira e configura a nova polilinha 2d
                    using (Autodesk.AutoCAD.DatabaseServices.Polyline acPoly2d = new Autodesk.AutoCAD.DatabaseServices.Polyline())
                    {
                        //Cria os vertices da nova polilinha
                        //O argumento Z é zero, porque a entidade Polyline é 2D Planar entitiy nao leva em consideração Z
                        foreach (Point3d pt in LPTS)
                        {
                            // Each vertex is inserted at index 0, so the finished polyline runs
                            // through the points in reverse order.
                            acPoly2d.AddVertexAt(0, new Point2d(pt.X, pt.Y), 0, 0, 0);
                        }

                        //Adiciona a nova polilinha na model space table 
                        btr.AppendEntity(acPoly2d);
                        tr.AddNewlyCreatedDBObject(acPoly2d, true);
                    }
                }
                else
                {
                    //Cira e configura a nova polilinha 3d
                    using (Autodesk.AutoCAD.DatabaseServices.Polyline3d nv3dpl = new Autodesk.AutoCAD.DatabaseServices.Polyline3d())
                    {
                        //Configurara a nova polilinha
                        nv3dpl.SetDatabaseDefaults();
                        //Adiciona a nova polilinha na model space table 
                        btr.AppendEntity(nv3dpl);
                        //Cria os vertices da nova polilinha
                        foreach (Point3d pt in LPTS)
                        {
                            // The 3D polyline is appended to model space before its vertices are
                            // appended to it.
                            using (PolylineVertex3d po3dvetex = new PolylineVertex3d(pt))
                            {
                                nv3dpl.AppendVertex(po3dvetex);
                            }
                        }
                    }
                }

                //Salva as alterações
                tr.Commit();
            }
        }
        /// <summary>
        /// For each angle from 0 up to below 180 degrees, lays a family of parallel lines ESP apart
        /// across the surface and measures them. A line's samples are cut into runs wherever the
        /// surface has a gap. It returns one row per angle [angle, total run length, mean run
        /// length, run count], together with the mean grade along each central line. It needs
        /// surface boundaries, because their extents size the lines.
        /// </summary>
        public (List<List<double>>, List<double>) Oti(double ESP)
        {
            CivilDocument cDoc = CivilApplication.ActiveDocument;
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            Database acCurDb = doc.Database;

            List<string> SFCSL = new List<string>();

            List<List<double>> RES = new List<List<double>>();
            List<double> reslp = new List<double>();
            // The progress bar runs from 0 to 180 so that it can show the current angle directly.
            proBar.Maximum = 180;
            proBar.Minimum = 0;
            proBar.Value = 0;

            using (Transaction acTrans = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
            {
                try
                {
                    ObjectIdCollection surfacesId = cDoc.GetSurfaceIds();
                    if (surfacesId.Count > 0)
                    {
                        // A surfaceId that is no longer among the document's surfaces falls back
                        // to the first surface.
                        if (!surfacesId.Contains(surfaceId))
                        {
                            surfaceId = surfacesId[0];
                        }
                        vdb.TinSurface oTinSurface;
                        oTinSurface = (vdb.TinSurface)surfaceId.GetObject(OpenMode.ForWrite);
                        SurfaceDefinitionBoundaries oBoundaries = oTinSurface.BoundariesDefinition;
                        // Without boundaries there are no extents to measure, and a message is
                        // shown instead; button1_Click normally adds a boundary first.
                        if (oBoundaries.Count > 0)
                        {
                            // These sentinels are replaced by the first boundary vertex, so the
                            // box bounds only real vertices.
                            double menx = 9999999999.0;
                            double maxx = -9999999999.0;
                            double meny = 9999999999.0;
                            double maxy = -9999999999.0;

                            int nBoundaries = oBoundaries.Count;
                            Point3dCollection newbd = new Point3dCollection();
                            for (var i = 0; i < nBoundaries; i++)
                            {
                                // The box covers every vertex of every boundary definition.
                                foreach (vdb.SurfaceBoundary oBoundary in oBoundaries[i])
                                {
                                    foreach (Point3d oPt in oBoundary.Vertices)
                                    {
                                        if (oPt.X < menx) { menx = oPt.X; }
                                        if (oPt.Y < meny) { meny = oPt.Y; }
                                        if (oPt.X > maxx) { maxx = oPt.X; }
                                        if (oPt.Y > maxy) { maxy = oPt.Y; }
                                    }
                                }
                            }
                            Point2d ttcMIN = new Point2d(menx, meny);
                            Point2d ttcMAX = new Point2d(maxx, maxy);
                            // The base line runs horizontally through the box centre and is as
                            // long as the box diagonal, so it spans the box at any rotation.
                            // Example: a box from (0,0) to (300,400) has diagonal 500 and centre
                            // (150,200), which gives A = (−100,200) and B = (400,200).
                            Point2d ttcCEN = new Point2d((menx + maxx) / 2, (meny + maxy) / 2);
                            double distAB = ttcMIN.GetDistanceTo(ttcMAX);
                            Point2d nPtA = new Point2d(ttcCEN.X - (distAB / 2), ttcCEN.Y);
                            Point2d nPtB = new Point2d(ttcCEN.X + (distAB / 2), ttcCEN.Y);

                            // The step comes from txtStep on each pass and must be positive for
                            // the loop to end; a step of 1 gives 180 rows, for 0 to 179.
                            for (double angle = 0; angle < 180;)
                            {
                                // Both ends turn about the box centre by the current angle in
                                // degrees, counterclockwise.
                                Point2d rotPointA = Rotaciona_Coord(nPtA, ttcCEN, angle);
                                Point2d rotPointB = Rotaciona_Coord(nPtB, ttcCEN, angle);
                                // Convert.ToInt16 rounds the angle, and any angle here stays below
                                // the bar's maximum of 180.
                                proBar.Value = Convert.ToInt16(angle);
                                proBar.Update();
                                double tLON = 0;
                                int qTft = 0;
                                Point3dCollection ElevVert = new Point3dCollection();
                                // SampleElevations returns the points where the segment crosses
                                // the surface's triangle edges, with their elevations.
                                ElevVert = oTinSurface.SampleElevations(
                                                    new Point3d(rotPointA.X, rotPointA.Y, 0),
                                                    new Point3d(rotPointB.X, rotPointB.Y, 0));
                                double mslp = 0;
                                double mslpl = 0;
                                if (ElevVert.Count > 1)
                                {
                                    // The central line counts as a single run from its first to
                                    // its last sample, measured in 3D, even when there are gaps
                                    // between them.
                                    tLON = tLON + ElevVert[0].DistanceTo(ElevVert[ElevVert.Count - 1]);
                                    qTft = qTft + 1;
                                    try
                                    {
                                        // Each segment's grade is weighted by its plan length.
                                        // Example: 10 m with a 0.5 m rise (5%) and 30 m with a 0.3
                                        // m rise (1%) give (5 × 10 + 1 × 30) / 40 = 2%. The grade
                                        // is absolute, so rises and falls both count.
                                        for (int j = 1; j < ElevVert.Count; j += 1)
                                        {
                                            Point3d p1 = ElevVert[j - 1];
                                            Point3d p2 = ElevVert[j];
                                            double z = Math.Abs(ElevVert[j].Z - ElevVert[j - 1].Z);
                                            double dist = Math.Sqrt(Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2));
                                            double mslpd = z * 100 / dist;
                                            mslp += (mslpd * dist);
                                            mslpl += dist;
                                        }
                                        if (mslpl > 0) { mslp /= mslpl; }
                                    }
                                    catch
                                    {
                                        // 999 marks an angle whose slope computation threw, which
                                        // keeps it from being picked as the lowest slope in
                                        // RELATORIO_LINHAS.
                                        mslp = 999;
                                    }
                                }
                                // One slope value is added for every angle, including 0 when there
                                // were fewer than two samples, so RES_SLP stays aligned with the
                                // rows.
                                reslp.Add(mslp);

                                // ANGL is in radians; adding or subtracting π/2 to it gives the
                                // two perpendicular directions for the offsets.
                                double ANGL = AngPontos(rotPointA, rotPointB);

                                Point2d ttA = rotPointA;
                                Point2d ttB = rotPointB;
                                // Offsets on the +90° side, at most 2000 lines. The loop ends at
                                // the first line whose sampling throws, which is taken to mean the
                                // line has left the surface.
                                for (int i = 0; i < 2000; i++)
                                {
                                    // Both ends move by ESP along the perpendicular, so every
                                    // offset line keeps the central line's length and direction.
                                    ttA = new Point2d(ttA.X + ESP * Math.Cos(ANGL + (Math.PI / 2)), ttA.Y + ESP * Math.Sin(ANGL + (Math.PI / 2)));
                                    ttB = new Point2d(ttB.X + ESP * Math.Cos(ANGL + (Math.PI / 2)), ttB.Y + ESP * Math.Sin(ANGL + (Math.PI / 2)));
                                    try
                                    {
                                        ElevVert = oTinSurface.SampleElevations(
                                                               new Point3d(ttA.X, ttA.Y, 0),
                                                               new Point3d(ttB.X, ttB.Y, 0));
                                    }
                                    catch { break; }
                                    // ontem is the first sample of the current run and ultimo the
                                    // last sample whose preceding segment lies on the surface.
                                    int ontem = 0;
                                    int ultimo = 0;
                                    if (ElevVert.Count > 1)
                                    {
                                        for (int j = 0; j < ElevVert.Count; j += 1)
                                        {
                                            if (j > 0)
                                            {
                                                try
                                                {
                                                    Point2d mPT = new Point2d(
                                                                            (ElevVert[j - 1].X + ElevVert[j].X) / 2,
                                                                            (ElevVert[j - 1].Y + ElevVert[j].Y) / 2
                                                                             );
                                                    // The segment midpoint is tested because
                                                    // FindElevationAtXY throws off the surface; the
                                                    // elevation itself is not used.
                                                    double elev = oTinSurface.FindElevationAtXY(mPT.X, mPT.Y);
                                                    ultimo = j;
                                                }
                                                catch
                                                {
                                                    // The midpoint of segment j is off the surface, so
                                                    // the run ends at the last good sample (ultimo) and
                                                    // the next run starts at sample j. For samples 0–5
                                                    // with only the 2–3 midpoint off the surface, the
                                                    // runs are 0→2 and 3→5, giving two lines.
                                                    tLON = tLON + ElevVert[ontem].DistanceTo(ElevVert[ultimo]);
                                                    qTft = qTft + 1;
                                                    ontem = ultimo + 1;
                                                }
                                            }
                                        }
                                        // The run still open after the walk is closed here, so
                                        // every line with two or more samples adds at least one
                                        // run.
                                        tLON = tLON + ElevVert[ontem].DistanceTo(ElevVert[ultimo]);
                                        qTft = qTft + 1;
                                    }
                                }

                                // The same sweep on the −90° side, starting again from the central
                                // line, which is not counted twice.
                                ttA = rotPointA;
                                ttB = rotPointB;
                                for (int i = 0; i < 2000; i++)
                                {
                                    ttA = new Point2d(ttA.X + ESP * Math.Cos(ANGL - (Math.PI / 2)), ttA.Y + ESP * Math.Sin(ANGL - (Math.PI / 2)));
                                    ttB = new Point2d(ttB.X + ESP * Math.Cos(ANGL - (Math.PI / 2)), ttB.Y + ESP * Math.Sin(ANGL - (Math.PI / 2)));
                                    try
                                    {
                                        ElevVert = oTinSurface.SampleElevations(
                                                               new Point3d(ttA.X, ttA.Y, 0),
                                                               new Point3d(ttB.X, ttB.Y, 0));
                                    }
                                    catch { break; }
                                    int ontem = 0;
                                    int ultimo = 0;
                                    if (ElevVert.Count > 1)
                                    {
                                        for (int j = 0; j < ElevVert.Count; j += 1)
                                        {
                                            if (j > 0)
                                            {
                                                try
                                                {
                                                    Point2d mPT = new Point2d(
                                                                            (ElevVert[j - 1].X + ElevVert[j].X) / 2,
                                                                            (ElevVert[j - 1].Y + ElevVert[j].Y) / 2
                                                                             );
                                                    double elev = oTinSurface.FindElevationAtXY(mPT.X, mPT.Y);
                                                    ultimo = j;
                                                }
                                                catch
                                                {
                                                    tLON = tLON + ElevVert[ontem].DistanceTo(ElevVert[ultimo]);
                                                    qTft = qTft + 1;
                                                    ontem = ultimo + 1;
                                                }
                                            }
                                        }
                                        tLON = tLON + ElevVert[ontem].DistanceTo(ElevVert[ultimo]);
                                        qTft = qTft + 1;
                                    }
                                }

                                // The row layout [angle, total, mean, count] is relied on by the
                                // fixed column indexes in RELATORIO_LINHAS.
                                List<double> resd = new List<double>();
                                resd.Add(angle);
                                resd.Add(tLON);
                                // Mean run length is total length divided by run count; when no
                                // line had two samples the count is 0 and the division yields a
                                // non-finite value.
                                resd.Add(tLON / qTft);
                                resd.Add(qTft);
                                RES.Add(resd);
                                // The loop advances only here, after the row for the current angle
                                // has been added.
                                angle = angle + Convert.ToDouble(txtStep.Text);
                            }
                        }
                        else
                        {
                            // Missing boundaries and an empty drawing each get their own message;
                            // both return empty lists.
                            MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string18"),AGK_Translation_Loader.I18n.TXT("@f2_string17"));
                        }
                    }
                    else
                    {
                        MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string19"), AGK_Translation_Loader.I18n.TXT("@f2_string17"));
                    }

                    acTrans.Commit();
                }
                catch (System.Exception rfv)
                {
                    // Any other failure shows its message and aborts the transaction; the rows
                    // collected before the failure are still returned.
                    MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string1") + rfv.Message);
                    acTrans.Abort();
                }
            }
            return (RES, reslp);
        }

        /// <summary>
        /// Draws a planar polyline from p1 to p2. With ESPV &gt; 0 it places vertices at equal
        /// spacing no larger than ESPV; otherwise only the two ends are used.
        /// </summary>
        public void faz_polilinha(Point3d p1, Point3d p2, Database acCurDb, double ESPV)
        {
            Point2dCollection PPTS = new Point2dCollection();
            if (ESPV > 0)
            {
                // The number of pieces is the whole number of ESPV that fit, with at least 1.
                // Example: 23 over 5 gives 4 pieces of 5.75 and 5 vertices; 3 over 5 gives 1
                // piece, so only the two ends.
                int NZ = Convert.ToInt32(Math.Truncate(p1.DistanceTo(p2) / ESPV));
                if (NZ < 1) { NZ = 1; }
                double dd = p1.DistanceTo(p2) / NZ;
                double anpts = Form1.angpts(new Point2d(p1.X, p1.Y), new Point2d(p2.X, p2.Y));
                Point2d pp = new Point2d(p1.X, p1.Y);
                PPTS.Add(pp);
                for (var i = 0; i < NZ; i++)
                {
                    // Each vertex is placed dd from the previous one in the p1-to-p2 direction,
                    // using Form1.angpts and Form1.PolarPoints; both ends are included.
                    PPTS.Add(pp = Form1.PolarPoints(pp, anpts, dd));
                }
            }
            else
            {
                // A zero spacing, which txtVSpacing_Leave writes for unreadable input, draws a
                // straight two-vertex line.
                PPTS.Add(new Point2d(p1.X, p1.Y));
                PPTS.Add(new Point2d(p2.X, p2.Y));
            }
            // Uses its own transaction on the given database, nested inside desLinhas's
            // transaction.
            using (Transaction acTrans2 = acCurDb.TransactionManager.StartTransaction())
            {
                BlockTable acBlkTbl2 = (BlockTable)acTrans2.GetObject(acCurDb.BlockTableId, OpenMode.ForRead);
                BlockTableRecord acBlkTblRec2 = (BlockTableRecord)acTrans2.GetObject(
                                acBlkTbl2[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

                using (Polyline acPoly = new Polyline())
                {
                    foreach (var pt in PPTS)
                    {
                        // Vertices are inserted at index 0, so the polyline's start is p2's end.
                        acPoly.AddVertexAt(0, pt, 0, 0, 0);
                    }
                    acBlkTblRec2.AppendEntity(acPoly);
                    acTrans2.AddNewlyCreatedDBObject(acPoly, true);
                }
                acTrans2.Commit();
            }

        }
        /// <summary>
        /// Returns the direction from p1 to p2 in radians, in the range −π to π, measured from the
        /// +X axis.
        /// </summary>
        public static double AngPontos(Point2d p1, Point2d p2)
        {
            double dx = p2.X - p1.X;
            double anpts = Math.Atan2(p2.Y - p1.Y, dx);
            return anpts;
        }

        /// <summary>
        /// The plan centroid is the mean of the three vertex X and Y values; Z is ignored.
        /// </summary>
        public static Point2d getTriangleCentroid(vdb.TinSurfaceTriangle triangle)
        {
            double xCoord = (triangle.Vertex1.Location.X + triangle.Vertex2.Location.X + triangle.Vertex3.Location.X) / 3;
            double yCoord = (triangle.Vertex1.Location.Y + triangle.Vertex2.Location.Y + triangle.Vertex3.Location.Y) / 3;
            return new Point2d(xCoord, yCoord);
        }
        /// <summary>
        /// Heron's formula on the 3D edge lengths, so the result is the sloped face area, not the
        /// plan area. Example: sides 3, 4, 5 give s = 6 and √(6·3·2·1) = 6.
        /// </summary>
        public static double AreaOfTriangle(Point3d pt1, Point3d pt2, Point3d pt3)
        {
            double A = pt1.DistanceTo(pt2);
            double B = pt2.DistanceTo(pt3);
            double C = pt3.DistanceTo(pt1);
            double S = (A + B + C) / 2;
            return Math.Sqrt(S * (S - A) * (S - B) * (S - C));
        }

        /// <summary>
        /// For each angle, measures every triangle's grade in that direction and sums triangle
        /// areas into slope bands and into at-or-below / above maxslo. The bands come from faixas,
        /// a ';'-separated list of ascending thresholds in percent. Each returned row holds the
        /// band percentages followed by the two shares.
        /// </summary>
        public List<List<double>> sloTri(string faixas, double maxslo)
        {
            string[] faixa = faixas.Split(';');
            // There is one slot more than thresholds; the last slot collects area steeper than the
            // last threshold.
            double[] contam = new double[faixa.Count() + 1];
            CivilDocument cDoc = CivilApplication.ActiveDocument;
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            Database acCurDb = doc.Database;
            proBar.Maximum = 180;
            proBar.Minimum = 0;
            proBar.Value = 0;
            List<string> SFCSL = new List<string>();

            List<List<double>> RESTRI = new List<List<double>>();
            try
            {

                double indPer = 0.0, inoPer = 0.0, sArea = 0.0, Angulo = 0.0;
                // The angle step is re-read from txtStep on every pass and must be positive for
                // the loop to end.
                while (Angulo < 180)
                {
                    double cordAng = Angulo * Math.PI / 180.0;
                    // The grade is measured over a fixed 0.1-unit step from each centroid.
                    double Dist = 0.1;
                    double tArslo = 0.0;
                    double indAr = 0.0;
                    double inoAr = 0.0;
                    proBar.Value = Convert.ToInt16(Angulo);
                    proBar.Update();

                    // The band totals restart at 0 for each angle.
                    for (int ina = 0; ina < contam.Count(); ina++)
                    {
                        contam[ina] = 0;
                    }

                    // A fresh transaction and surface lookup are used for every angle. If an angle
                    // fails, sArea, indPer and inoPer keep their previous values and appear again
                    // in that angle's row.
                    using (Transaction acTrans = acadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        try
                        {

                            ObjectIdCollection surfacesId = cDoc.GetSurfaceIds();
                            if (surfacesId.Count > 0)
                            {
                                // Same fallback as in Oti: when the chosen surface is missing, the
                                // first surface is used.
                                if (!surfacesId.Contains(surfaceId))
                                {
                                    surfaceId = surfacesId[0];
                                }
                                vdb.TinSurface oTinSurface;
                                oTinSurface = (vdb.TinSurface)surfaceId.GetObject(OpenMode.ForWrite);
                                GeneralProperties aa = oTinSurface.GetGeneralProperties();

                                ObjectIdCollection faces = new ObjectIdCollection();
                                BlockTable acBlkTbl = (BlockTable)acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead);
                                BlockTableRecord acBlkTblRec = (BlockTableRecord)acTrans.GetObject(
                                                acBlkTbl[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

                                double area = 0;
                                double bArcad, bArbaas, porcSl;
                                Point2d pTri, pTeste;
                                sArea = 0;
                                // Every triangle of the surface counts, whatever the boundaries.
                                foreach (vdb.TinSurfaceTriangle triangle in oTinSurface.Triangles)
                                {
                                    pTri = getTriangleCentroid(triangle);
                                    // The test point lies 0.1 away from the centroid in the
                                    // current direction; cordAng is that direction in radians.
                                    pTeste = new Point2d(pTri.X + (Dist * Math.Cos(cordAng)), pTri.Y + (Dist * Math.Sin(cordAng)));
                                    try
                                    {
                                        double elTri = oTinSurface.FindElevationAtXY(pTri.X, pTri.Y);
                                        double elTeste = oTinSurface.FindElevationAtXY(pTeste.X, pTeste.Y);
                                        bArcad = Math.Sqrt(Math.Pow((pTeste.X - pTri.X), 2) + Math.Pow((pTeste.Y - pTri.Y), 2));
                                        bArbaas = Math.Abs(elTeste - elTri);
                                        // Example: an elevation change of 0.002 over 0.1 gives 2%;
                                        // the absolute value makes both directions count the same.
                                        porcSl = (bArbaas / bArcad) * 100.0;

                                        // Heron's 3D area is the weight used for every total
                                        // below.
                                        area = AreaOfTriangle(triangle.Vertex1.Location, triangle.Vertex2.Location, triangle.Vertex3.Location);

                                        sArea += area;

                                        tArslo += ((bArbaas / bArcad) * area);
                                        // A grade exactly equal to maxslo counts as at or below
                                        // the limit.
                                        if (porcSl <= maxslo) { indAr += area; }
                                        else { inoAr += area; }
                                        for (int ina = 0; ina < faixa.Count(); ina++)
                                        {
                                            if (ina == 0)
                                            {
                                                if (porcSl <= Convert.ToDouble(faixa[ina]))
                                                {
                                                    contam[ina] = contam[ina] + area;
                                                }
                                            }
                                            else
                                            {
                                                if (
                                                    (porcSl > Convert.ToDouble(faixa[ina - 1]) && porcSl <= Convert.ToDouble(faixa[ina]))
                                                    )
                                                {
                                                    contam[ina] = contam[ina] + area;
                                                }
                                            }

                                            // The extra slot is filled only on the last threshold,
                                            // and only for grades above it.
                                            if (ina == faixa.Count() - 1 && porcSl > Convert.ToDouble(faixa[ina]))
                                            {
                                                contam[ina + 1] = contam[ina + 1] + area;
                                            }
                                        }
                                    }
                                    catch
                                    {
                                        // When an elevation lookup throws, usually because the
                                        // test point is off the surface, the triangle adds nothing
                                        // to the totals.
                                        porcSl = 0;
                                        area = 0;
                                    }
                                }
                                // Both shares are taken from the total area of the triangles
                                // counted for this angle.
                                indPer = (indAr / sArea) * 100.0;
                                inoPer = (inoAr / sArea) * 100.0;
                                // The larger share is set to 100 minus the smaller one, so the
                                // pair sums to exactly 100. Example: 60 and 40 stay 60 and 40.
                                if (indPer >= inoPer) { indPer = 100 - inoPer; }
                                if (inoPer >= indPer) { inoPer = 100 - indPer; }
                            }
                            acTrans.Commit();
                        }
                        catch (System.Exception ex)
                        {
                            // The error goes to the command line, not to a message box, and the
                            // loop moves on to the next angle.
                            ed.WriteMessage(AGK_Translation_Loader.I18n.TXT("@f2_string1") + "{0}", ex.Message);
                            acTrans.Abort();
                        }
                    }
                    // The row holds the band percentages in slot order, then the at-or-below share
                    // and the above share; RELATORIO_LINHAS reads the at-or-below share as the
                    // second-to-last entry.
                    List<double> RESTRId = new List<double>();
                    string lnOTM = Angulo.ToString() + ";";
                    foreach (double yui in contam)
                    {
                        lnOTM += (yui / sArea * 100.0).ToString("0.0") + ";";
                        RESTRId.Add((yui / sArea) * 100);
                    }
                    RESTRId.Add(indPer);
                    RESTRId.Add(inoPer);
                    RESTRI.Add(RESTRId);

                    // The angle advances only here, so an angle whose transaction failed still
                    // gets a row.
                    Angulo += Convert.ToDouble(txtStep.Text);
                }

            }
            catch
            {

            }
            // A failure outside the per-angle try, such as an unreadable step, ends the sweep
            // early, and only the rows collected so far are returned.
            return RESTRI;
        }

        /// <summary>
        /// Rotates C about pivot P by aD degrees counterclockwise. Example: (10,0) about (0,0) by
        /// 90 gives (0,10), up to floating-point rounding.
        /// </summary>
        public Point2d Rotaciona_Coord(Point2d C, Point2d P, double aD)
        {
            double aR = (aD * Math.PI) / (180);
            double Cosseno = Math.Cos(aR);
            double Seno = Math.Sin(aR);
            double Xc = C.X - P.X;
            double Yc = C.Y - P.Y;
            double xts = (Cosseno * Xc - Seno * Yc) + P.X;
            double yts = (Seno * Xc + Cosseno * Yc) + P.Y;
            return new Point2d(xts, yts);
        }
        /// <summary>
        /// Esc with no modifier keys closes the dialog as Cancel; the key is still passed to the
        /// base class.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            if (ModifierKeys == 0 && keyData == Keys.Escape)
            {
                this.DialogResult = DialogResult.Cancel;
                Close();
            }
            return base.ProcessDialogKey(keyData);
        }

        /// <summary>
        /// Fills the parameter boxes with built-in values, replaces them with the saved default
        /// line when one can be read, and rebuilds the grid from results kept from an earlier run.
        /// </summary>
        private void Form2_Load(object sender, EventArgs e)
        {
            txtSpacing.Text = "5";
            txtMxSlope.Text = "1.0";
            textSlopeR.Text = "1.0;2.0";
            txtStep.Text = "1.0";
            txtVSpacing.Text = "5";
            txtProgress.Text = "";
            txtProgress.Update();

            dataGridLines.RowHeadersVisible = false;

            try
            {
                // The default file holds a single line: spacing; maximum slope; bands joined by
                // ','; angle step; vertex spacing.
                using (StreamReader sw = new StreamReader(@"c:\teltano\agrocad\config\otm\default.otm"))
                {
                    string[] linha = sw.ReadLine().Split(';');
                    txtSpacing.Text = linha[0];
                    txtMxSlope.Text = linha[1];
                    // The bands are stored with ',' because ';' separates the fields, and they are
                    // turned back into ';' for the box.
                    textSlopeR.Text = linha[2].Replace(',', ';');
                    txtStep.Text = linha[3];
                    txtVSpacing.Text = linha[4];

                }
                // Runs only after the file was read without error. It reads the static results of
                // an earlier run; when there are none, its row highlighting throws and the catch
                // leaves the grid empty.
                RELATORIO_LINHAS();
            }
            catch
            {

            }
        }

        /// <summary>
        /// Runs the full analysis on surfaceId: adds a boundary from the surface's plan border when
        /// it has none, runs Oti and then sloTri, stores their results in the static lists and
        /// shows the report.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            Autodesk.Civil.ApplicationServices.CivilDocument cDoc = CivilApplication.ActiveDocument;
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            Database acCurDb = doc.Database;

            List<string> SFCSL = new List<string>();

            List<List<double>> RES = new List<List<double>>();
            proBar.Maximum = 180;
            proBar.Minimum = 0;
            proBar.Value = 0;

            using (Transaction acTrans = acadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
            {
                try
                {
                    ObjectIdCollection surfacesId = cDoc.GetSurfaceIds();
                    if (surfacesId.Count > 0)
                    {
                        // Same fallback to the first surface as in Oti and sloTri.
                        if (!surfacesId.Contains(surfaceId))
                        {
                            surfaceId = surfacesId[0];
                        }
                        vdb.TinSurface oTinSurface;
                        oTinSurface = acTrans.GetObject(surfaceId, OpenMode.ForWrite) as vdb.TinSurface;
                        SurfaceDefinitionBoundaries oBoundaries = oTinSurface.BoundariesDefinition;
                        // Without a boundary Oti has no extents, so the plan border is extracted
                        // and its first entity, when it is a 3D polyline, becomes a DataClip
                        // boundary.
                        if (oBoundaries.Count == 0)
                        {
                            ObjectIdCollection outBorderEntitiesIds = oTinSurface.ExtractBorder(v.SurfaceExtractionSettingsType.Plan);
                            Polyline3d oPoly = acTrans.GetObject(outBorderEntitiesIds[0], OpenMode.ForWrite) as Polyline3d;
                            if (oPoly != null)
                            {
                                Point2dCollection myPolyVertices = new Point2dCollection();
                                foreach (ObjectId o in oPoly)
                                {
                                    PolylineVertex3d oVert = (PolylineVertex3d)o.GetObject(OpenMode.ForRead);
                                    myPolyVertices.Add(new Point2d(oVert.Position.X,oVert.Position.Y));
                                }
                                // The first vertex is added again at the end so the boundary ring
                                // is closed.
                                myPolyVertices.Add(myPolyVertices[0]);
                                // A boundary is added only when the closed ring has more than two
                                // points; otherwise the count stays 0 and the message below is
                                // shown.
                                if (myPolyVertices.Count > 2)
                                {
                                    oTinSurface.BoundariesDefinition.AddBoundaries(myPolyVertices, 100.0, v.SurfaceBoundaryType.DataClip, true);
                                }
                            }
                            oBoundaries = oTinSurface.BoundariesDefinition;
                        }
                        if (oBoundaries.Count > 0)
                        {
                            textSlopeR.Text.Split(';');
                            txtProgress.Text = AGK_Translation_Loader.I18n.TXT("@f2_string2");
                            txtProgress.Update();
                            (List<List<double>> resOti, List<double> resSlp) = Oti(Convert.ToDouble(txtSpacing.Text));
                            RES_OTI = resOti;
                            RES_SLP = resSlp;
                            //nivela oS Pontos                       
                            txtProgress.Text = AGK_Translation_Loader.I18n.TXT("@f2_string2");
                            txtProgress.Update();
                            // sloTri must use the same angle step as Oti so that the rows of
                            // RES_OTI, RES_SLO and RES_SLP line up.
                            RES_SLO = sloTri(textSlopeR.Text, Convert.ToDouble(txtMxSlope.Text));
                            txtProgress.Text = "";
                            txtProgress.Update();
                            // The report is built only after all three static lists have been
                            // replaced.
                            RELATORIO_LINHAS();
                        }
                        else
                        {
                            MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string18"), AGK_Translation_Loader.I18n.TXT("@f2_string17"));
                        }
                    }
                    else
                    {
                        MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string19"), AGK_Translation_Loader.I18n.TXT("@f2_string17"));
                    }

                    acTrans.Commit();
                }
                catch
                {
                    // Any failure, including unreadable numbers in the boxes, aborts the outer
                    // transaction and shows a plain error.
                    acTrans.Abort();
                    MessageBox.Show("Error");
                }
            }
        }
        /// <summary>
        /// Joins each angle's RES_OTI, RES_SLO and RES_SLP values into one grid row, adds headers
        /// built from the band text, and highlights the best row for five measures. It requires the
        /// three lists to have the same length and the band text to split into the same number of
        /// thresholds that sloTri used.
        /// </summary>
        private void RELATORIO_LINHAS()
        {
            string[] faixas = textSlopeR.Text.Split(';');
            List<List<double>> RESTO = new List<List<double>>();
            proBar.Value = 0;
            proBar.Update();

            // These sentinels lose to any real value. The row indexes start at 180 and 100 and are
            // replaced by the first row; the comparisons are strict, so on a tie the lowest angle
            // keeps the mark.
            double maxiT = -9999999999999.0;
            double maxheT = -9999999999999.0;
            double mheT = 9999999999999.0;
            double mrsT = 9999999999999.0;
            double msmoT = -9999999999999.0;
            double mtmoT = 9999999999999.0;
            int wmaxiT = 180;
            int mheToS = 180;
            int msmoToS = 180;
            int wmheT = 180;
            int wllT = 100;

            // Row i of every list belongs to the same angle, because each list gains exactly one
            // entry per loop pass.
            for (int i = 0; i < RES_OTI.Count(); i++)
            {
                List<double> RESd = new List<double>();
                RESd.AddRange(RES_OTI[i]);
                RESd.AddRange(RES_SLO[i]);
                // Tracked measures: largest total length (also kept in vMAXLEN), smallest total
                // length (vMINLEN), largest mean length and smallest run count.
                if (RES_OTI[i][1] > maxheT) { maxheT = RES_OTI[i][1]; vMAXLEN = maxheT; msmoToS = i; }
                if (RES_OTI[i][1] < mheT) { mheT = RES_OTI[i][1]; vMINLEN = mheT; }
                if (RES_OTI[i][2] > msmoT) { msmoT = RES_OTI[i][2]; wmheT = i; }
                if (RES_OTI[i][3] < mrsT) { mrsT = RES_OTI[i][3]; wmaxiT = i; }
                // The second-to-last entry of a RES_SLO row is the share at or below the maximum
                // slope; the row with the largest share is marked.
                if (RES_SLO[i][RES_SLO[i].Count - 2] > maxiT) { maxiT = RES_SLO[i][RES_SLO[i].Count - 2]; mheToS = i; }
                // The row with the lowest mean grade along its central line is marked.
                if (RES_SLP[i] < mtmoT) { mtmoT = RES_SLP[i]; wllT = i; }

                RESTO.Add(RESd);
            }

            System.Data.DataTable dtt = new System.Data.DataTable("Report");
            //RELATÓRIO
            dtt.Columns.Add(new System.Data.DataColumn(AGK_Translation_Loader.I18n.TXT("@f2_string4")));
            dtt.Columns.Add(new System.Data.DataColumn(AGK_Translation_Loader.I18n.TXT("@f2_string5")));
            dtt.Columns.Add(new System.Data.DataColumn(AGK_Translation_Loader.I18n.TXT("@f2_string6")));
            dtt.Columns.Add(new System.Data.DataColumn(AGK_Translation_Loader.I18n.TXT("@f2_string7")));
            // Each band header spans from the previous threshold to the current one, starting at
            // 0%. Example: "1.0;2.0" gives "0% … 1.0%", "1.0% … 2.0%", and then the next line adds
            // the column for above 2.0%.
            string flll = "0%";
            for (int t = 0; t < faixas.Count(); t++)
            {
                dtt.Columns.Add(new System.Data.DataColumn(flll + " " + AGK_Translation_Loader.I18n.TXT("@f2_string8") + " " + faixas[t].Trim() + "%"));
                flll = faixas[t].Trim() + "%";
            }
            dtt.Columns.Add(new System.Data.DataColumn(AGK_Translation_Loader.I18n.TXT("@f2_string9") + " " + flll));
            // These two columns show the at-or-below and above shares for the current txtMxSlope
            // text.
            dtt.Columns.Add(new System.Data.DataColumn(AGK_Translation_Loader.I18n.TXT("@f2_string10") + " " + txtMxSlope.Text + "%"));
            dtt.Columns.Add(new System.Data.DataColumn(AGK_Translation_Loader.I18n.TXT("@f2_string11") + " " + txtMxSlope.Text + "%"));
            // The last column holds RES_SLP. Example with two thresholds: 4 + 3 + 2 + 1 = 10
            // columns.
            dtt.Columns.Add(new System.Data.DataColumn(AGK_Translation_Loader.I18n.TXT("@f2_string25")));

            int fj = 0;
            foreach (List<double> idf in RESTO)
            {
                System.Data.DataRow dr = dtt.NewRow();
                int l = 0;
                foreach (double tu in idf)
                {
                    // The direction gets three integer digits and one decimal, for example 5
                    // becomes "005.0"; the run count has no decimals; everything else has two
                    // decimals.
                    if (l == 0)
                    {
                        dr[l] = tu.ToString("000.0"); //DIRECTION
                    }
                    else if (l == 3)
                    {
                        dr[l] = tu.ToString("0");
                    }
                    else
                    {
                        dr[l] = tu.ToString("0.00");
                    }

                    l++;

                }

                // idf.Count is the index just past the combined values, which is the slope column.
                dr[idf.Count] = RES_SLP[fj].ToString("0.00");
                dtt.Rows.Add(dr);
                fj++;
            }

            // The table replaces the grid's data source, so any earlier marks and hidden rows
            // disappear.
            dataGridLines.DataSource = dtt;
            // Gold marks the winning rows; button4_Click leaves gold rows unchanged.
            dataGridLines.Rows[msmoToS].DefaultCellStyle.BackColor = Color.Gold;
            dataGridLines.Rows[wmheT].DefaultCellStyle.BackColor = Color.Gold;
            dataGridLines.Rows[wmaxiT].DefaultCellStyle.BackColor = Color.Gold;
            dataGridLines.Rows[mheToS].DefaultCellStyle.BackColor = Color.Gold;
            dataGridLines.Rows[wllT].DefaultCellStyle.BackColor = Color.Gold;
            dataGridLines.Rows[msmoToS].Cells[1].Style.BackColor = Color.ForestGreen;
            dataGridLines.Rows[msmoToS].Cells[1].Style.ForeColor = Color.White;
            dataGridLines.Rows[wmheT].Cells[2].Style.BackColor = Color.ForestGreen;
            dataGridLines.Rows[wmheT].Cells[2].Style.ForeColor = Color.White;
            dataGridLines.Rows[wmaxiT].Cells[3].Style.BackColor = Color.ForestGreen;
            dataGridLines.Rows[wmaxiT].Cells[3].Style.ForeColor = Color.White;
            // RES_OTI[0].Count + RES_SLO[0].Count − 2 is the at-or-below share column. Example: 4
            // + 5 − 2 = 7 with two thresholds; the index without the −2 (9) is the slope column.
            dataGridLines.Rows[mheToS].Cells[RES_OTI[0].Count + RES_SLO[0].Count - 2].Style.BackColor = Color.ForestGreen;
            dataGridLines.Rows[mheToS].Cells[RES_OTI[0].Count + RES_SLO[0].Count - 2].Style.ForeColor = Color.White;
            dataGridLines.Rows[wllT].Cells[RES_OTI[0].Count + RES_SLO[0].Count].Style.BackColor = Color.ForestGreen;
            dataGridLines.Rows[wllT].Cells[RES_OTI[0].Count + RES_SLO[0].Count].Style.ForeColor = Color.White;
        }
        /// <summary>
        /// Exit: erases every "PARTIAL" surface and closes the dialog as Cancel. A failure while
        /// erasing is rolled back, but the dialog still closes.
        /// </summary>
        private void button3_Click(object sender, EventArgs e)
        {

            Database acCurDb = acadApp.DocumentManager.MdiActiveDocument.Database;
            CivilDocument cDoc = CivilApplication.ActiveDocument;
            using (Transaction acTrans = acadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
            {
                try
                {
                    ObjectIdCollection surfacesId = new ObjectIdCollection();
                    surfacesId = cDoc.GetSurfaceIds();
                    for (var i = 0; i < surfacesId.Count; i++)
                    {
                        vdb.TinSurface oTinSurface = acTrans.GetObject(surfacesId[i], OpenMode.ForWrite) as vdb.TinSurface;
                        if (oTinSurface != null)
                        {
                            if (oTinSurface.Name == "PARTIAL") { oTinSurface.Erase(); }
                        }
                    }
                    acTrans.Commit();
                }
                catch { acTrans.Abort(); }
            }
            this.DialogResult = DialogResult.Cancel;

        }


        /// <summary>
        /// Draws the lines for the angle in the first selected row, removes the "PARTIAL" surfaces
        /// and closes the dialog. Without rows or a selection it shows a message and stays open.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            if (dataGridLines.Rows.Count > 0)
            {
                if (dataGridLines.SelectedRows.Count > 0)
                {
                    // The lines are drawn before the erasure below, because surfaceId may name the
                    // "PARTIAL" surface. The angle is parsed from the row's formatted direction
                    // text.
                    desLinhas(Convert.ToDouble(txtSpacing.Text),
                          Convert.ToDouble(dataGridLines.SelectedRows[0].Cells[0].Value), Convert.ToDouble(txtVSpacing.Text));
                    Database acCurDb = acadApp.DocumentManager.MdiActiveDocument.Database;
                    CivilDocument cDoc = CivilApplication.ActiveDocument;
                    using (Transaction acTrans = acadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        try
                        {
                            ObjectIdCollection surfacesId = new ObjectIdCollection();
                            surfacesId = cDoc.GetSurfaceIds();
                            for (var i = 0; i < surfacesId.Count; i++)
                            {
                                vdb.TinSurface oTinSurface = acTrans.GetObject(surfacesId[i], OpenMode.ForWrite) as vdb.TinSurface;
                                if (oTinSurface != null)
                                {
                                    if (oTinSurface.Name == "PARTIAL") { oTinSurface.Erase(); }
                                }
                            }
                            acTrans.Commit();
                        }
                        catch { acTrans.Abort(); }
                    }
                    // Closing happens even when the erasure failed and was rolled back.
                    this.DialogResult = DialogResult.Cancel;
                    return;
                }
                else
                {
                    MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string20"), AGK_Translation_Loader.I18n.TXT("@f2_string17"));
                }
            }
            else
            {
                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string21"), AGK_Translation_Loader.I18n.TXT("@f2_string17"));
            }
        }
        /// <summary>
        /// Draws the line runs for a single angle ANG_LIN, with the same geometry as Oti: the
        /// central line plus up to 2000 offsets ESP apart on each side, cut wherever a segment's
        /// midpoint is off the surface. When chkTheme is checked it then overlays each segment
        /// steeper than the maximum slope. ESPVER is the vertex spacing passed to faz_polilinha.
        /// </summary>
        public void desLinhas(double ESP, double ANG_LIN, double ESPVER)
        {
            Autodesk.Civil.ApplicationServices.CivilDocument cDoc = CivilApplication.ActiveDocument;
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            Database acCurDb = doc.Database;

            List<string> SFCSL = new List<string>();

            List<List<double>> RES = new List<List<double>>();
            List<List<Point2d>> RESTP = new List<List<Point2d>>();
            using (Transaction acTrans = acadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
            {
                try
                {
                    ObjectIdCollection surfacesId = cDoc.GetSurfaceIds();

                    //SURFACE CONFIG

                    vdb.TinSurface oTinSurface;
                    // surfaceId is used directly, with no fallback and no boundary check; without
                    // boundaries the sentinels remain and the lines are built from them.
                    oTinSurface = (vdb.TinSurface)surfaceId.GetObject(OpenMode.ForWrite);
                    SurfaceDefinitionBoundaries oBoundaries = oTinSurface.BoundariesDefinition;
                    int nBoundaries = oBoundaries.Count;
                    Point3dCollection newbd = new Point3dCollection();

                    double menx = 9999999999.0;
                    double maxx = -9999999999.0;
                    double meny = 9999999999.0;
                    double maxy = -9999999999.0;
                    for (var b = 0; b < nBoundaries; b++)
                    {
                        foreach (vdb.SurfaceBoundary oBoundary in oBoundaries[b])
                        {
                            foreach (Point3d oPt in oBoundary.Vertices)
                            {
                                if (oPt.X < menx) { menx = oPt.X; }
                                if (oPt.Y < meny) { meny = oPt.Y; }
                                if (oPt.X > maxx) { maxx = oPt.X; }
                                if (oPt.Y > maxy) { maxy = oPt.Y; }
                            }
                        }
                    }
                    Point2d ttcMIN = new Point2d(menx, meny);
                    Point2d ttcMAX = new Point2d(maxx, maxy);
                    Point2d ttcCEN = new Point2d((menx + maxx) / 2, (meny + maxy) / 2);

                    // The diagonal length makes the lines span the boundary box at any angle, as
                    // in Oti.
                    double distAB = ttcMIN.GetDistanceTo(ttcMAX);

                    Point2d nPtA = new Point2d(ttcCEN.X - (distAB / 2), ttcCEN.Y);
                    Point2d nPtB = new Point2d(ttcCEN.X + (distAB / 2), ttcCEN.Y);

                    Point2d rotPointA = Rotaciona_Coord(nPtA, ttcCEN, ANG_LIN);
                    Point2d rotPointB = Rotaciona_Coord(nPtB, ttcCEN, ANG_LIN);

                    Point3dCollection ElevVert = new Point3dCollection();
                    ElevVert = oTinSurface.SampleElevations(
                                           new Point3d(rotPointA.X, rotPointA.Y, 0),
                                           new Point3d(rotPointB.X, rotPointB.Y, 0));
                    int ontem = 0;
                    int ultimo = 0;
                    if (ElevVert.Count > 1)
                    {
                        // Run splitting matches Oti. In addition, each on-surface segment is
                        // checked with AnaliSlope, and the steep ones are kept in RESTP for the
                        // overlay.
                        for (int j = 1; j < ElevVert.Count; j++)
                        {
                            if (j > 0)
                            {
                                try
                                {
                                    Point2d mPT = new Point2d(
                                                            (ElevVert[j - 1].X + ElevVert[j].X) / 2,
                                                            (ElevVert[j - 1].Y + ElevVert[j].Y) / 2
                                                             );
                                    double elev = oTinSurface.FindElevationAtXY(mPT.X, mPT.Y);
                                    ultimo = j;
                                    // AnaliSlope reads elevations at the segment ends and re-reads
                                    // txtMxSlope for every segment.
                                    if (AnaliSlope(
                                        new Point2d(ElevVert[j - 1].X, ElevVert[j - 1].Y),
                                        new Point2d(ElevVert[j].X, ElevVert[j].Y),
                                        oTinSurface,
                                        Convert.ToDouble(txtMxSlope.Text)))
                                    {
                                        RESTP.Add(new List<Point2d>()
                                                            {
                                                                new Point2d(ElevVert[j - 1].X, ElevVert[j - 1].Y),
                                                                new Point2d(ElevVert[j].X, ElevVert[j].Y)
                                                            }
                                                            );
                                    }
                                }
                                catch
                                {
                                    // A midpoint off the surface ends the current run: it is drawn
                                    // from ontem to ultimo, and the next run starts after ultimo.
                                    faz_polilinha(ElevVert[ontem], ElevVert[ultimo], acCurDb, ESPVER);
                                    ontem = ultimo + 1;
                                }
                            }
                        }
                        // The run still open after the walk is drawn here, so a fully covered line
                        // becomes a single polyline.
                        faz_polilinha(ElevVert[ontem], ElevVert[ultimo], acCurDb, ESPVER);
                    }

                    double ANGL = AngPontos(rotPointA, rotPointB);

                    Point2d ttA = rotPointA;
                    Point2d ttB = rotPointB;
                    // Offsets on the +90° side, ending at the first line whose sampling throws, at
                    // most 2000 lines.
                    for (int i = 0; i < 2000; i++)
                    {
                        ttA = new Point2d(ttA.X + ESP * Math.Cos(ANGL + (Math.PI / 2)), ttA.Y + ESP * Math.Sin(ANGL + (Math.PI / 2)));
                        ttB = new Point2d(ttB.X + ESP * Math.Cos(ANGL + (Math.PI / 2)), ttB.Y + ESP * Math.Sin(ANGL + (Math.PI / 2)));
                        try
                        {
                            ElevVert = oTinSurface.SampleElevations(
                                                   new Point3d(ttA.X, ttA.Y, 0),
                                                   new Point3d(ttB.X, ttB.Y, 0));
                        }
                        catch { break; }
                        ontem = 0;
                        ultimo = 0;
                        if (ElevVert.Count > 1)
                        {
                            for (int j = 1; j < ElevVert.Count; j++)
                            {
                                if (j > 0)
                                {
                                    try
                                    {
                                        Point2d mPT = new Point2d(
                                                                (ElevVert[j - 1].X + ElevVert[j].X) / 2,
                                                                (ElevVert[j - 1].Y + ElevVert[j].Y) / 2
                                                                 );
                                        double elev = oTinSurface.FindElevationAtXY(mPT.X, mPT.Y);
                                        ultimo = j;
                                        if (AnaliSlope(
                                            new Point2d(ElevVert[j - 1].X, ElevVert[j - 1].Y),
                                            new Point2d(ElevVert[j].X, ElevVert[j].Y),
                                            oTinSurface,
                                            Convert.ToDouble(txtMxSlope.Text)))
                                        {
                                            RESTP.Add(new List<Point2d>()
                                                                {
                                                                    new Point2d(ElevVert[j - 1].X, ElevVert[j - 1].Y),
                                                                    new Point2d(ElevVert[j].X, ElevVert[j].Y)
                                                                }
                                                                );
                                        }
                                    }
                                    catch
                                    {
                                        faz_polilinha(ElevVert[ontem], ElevVert[ultimo], acCurDb, ESPVER);
                                        ontem = ultimo + 1;
                                    }
                                }
                            }
                            faz_polilinha(ElevVert[ontem], ElevVert[ultimo], acCurDb, ESPVER);
                        }

                    }

                    ttA = rotPointA;
                    ttB = rotPointB;
                    for (int i = 0; i < 2000; i++)
                    {
                        ttA = new Point2d(ttA.X + ESP * Math.Cos(ANGL - (Math.PI / 2)), ttA.Y + ESP * Math.Sin(ANGL - (Math.PI / 2)));
                        ttB = new Point2d(ttB.X + ESP * Math.Cos(ANGL - (Math.PI / 2)), ttB.Y + ESP * Math.Sin(ANGL - (Math.PI / 2)));
                        try
                        {
                            ElevVert = oTinSurface.SampleElevations(
                                                   new Point3d(ttA.X, ttA.Y, 0),
                                                   new Point3d(ttB.X, ttB.Y, 0));
                        }
                        catch { break; }
                        ontem = 0;
                        ultimo = 0;
                        if (ElevVert.Count > 1)
                        {
                            for (int j = 1; j < ElevVert.Count; j++)
                            {
                                if (j > 0)
                                {
                                    try
                                    {
                                        Point2d mPT = new Point2d(
                                                                (ElevVert[j - 1].X + ElevVert[j].X) / 2,
                                                                (ElevVert[j - 1].Y + ElevVert[j].Y) / 2
                                                                 );
                                        double elev = oTinSurface.FindElevationAtXY(mPT.X, mPT.Y);
                                        ultimo = j;
                                        if (AnaliSlope(
                                            new Point2d(ElevVert[j - 1].X, ElevVert[j - 1].Y),
                                            new Point2d(ElevVert[j].X, ElevVert[j].Y),
                                            oTinSurface,
                                            Convert.ToDouble(txtMxSlope.Text)))
                                        {
                                            RESTP.Add(new List<Point2d>()
                                                                {
                                                                    new Point2d(ElevVert[j - 1].X, ElevVert[j - 1].Y),
                                                                    new Point2d(ElevVert[j].X, ElevVert[j].Y)
                                                                }
                                           );
                                        }
                                    }
                                    catch
                                    {
                                        faz_polilinha(ElevVert[ontem], ElevVert[ultimo], acCurDb, ESPVER);
                                        ontem = ultimo + 1;
                                    }
                                }
                            }
                            faz_polilinha(ElevVert[ontem], ElevVert[ultimo], acCurDb, ESPVER);
                        }

                    }
                    // The steep segments are drawn only after all lines, each as a separate red
                    // (colour index 1) polyline of width 1.
                    if (chkTheme.Checked)
                    {
                        foreach (List<Point2d> dfg in RESTP)
                        {
                            DesPoly(dfg[0], dfg[1], 1);
                        }
                    }

                    acTrans.Commit();

                }
                catch (System.Exception ex)
                {
                    MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string1") + ex.Message);
                    acTrans.Abort();
                }
            }
        }

        /// <summary>
        /// Returns true when the grade between p1 and p2 is strictly greater than MaxSlope percent.
        /// Example: elevations 100 and 100.3 over 10 give 3%, which is above 1, so true. A point
        /// off the surface makes the lookup throw to the caller.
        /// </summary>
        public bool AnaliSlope(Point2d p1, Point2d p2, vdb.TinSurface oSurface, double MaxSlope)
        {
            double z1 = oSurface.FindElevationAtXY(p1.X, p1.Y);
            double z2 = oSurface.FindElevationAtXY(p2.X, p2.Y);
            double dist = Convert.ToDouble(Math.Sqrt(Math.Pow(p2.X - p1.X, 2) + Math.Pow(p2.Y - p1.Y, 2)));
            if (Math.Abs(z2 - z1) / dist * 100 > MaxSlope) { return true; }
            return false;
        }

        /// <summary>
        /// Adds one two-vertex planar polyline with start and end width 1, coloured by the given
        /// colour index, in its own transaction.
        /// </summary>
        public void DesPoly(Point2d oPt, Point2d Pt, short COR)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = doc.Database;
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                //Open up the blocktable
                BlockTable bt = tr.GetObject(acCurDb.BlockTableId, OpenMode.ForRead) as BlockTable;
                // Open ModeSpace
                BlockTableRecord btr = tr.GetObject(bt[Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace],
                                                OpenMode.ForWrite) as BlockTableRecord;

                //Create a polyline entity object, add it to model space
                //Add the verticies
                // then add the primitvies to the drawing/block table record
                using (Polyline acPoly = new Polyline())
                {
                    acPoly.AddVertexAt(0, new Point2d(oPt.X, oPt.Y),
                              0, 1, 1);
                    acPoly.AddVertexAt(0, new Point2d(Pt.X, Pt.Y),
                      0, 1, 1);
                    // COR is an AutoCAD colour index; desLinhas passes 1.
                    acPoly.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, COR);

                    //Add the new object to the block table record and the transaction
                    btr.AppendEntity(acPoly);
                    tr.AddNewlyCreatedDBObject(acPoly, true);
                }
                // commit the changes and dispose of the transaction
                tr.Commit();
            }
        }



        /// <summary>
        /// Writes every grid column and row to a ';'-separated file in the system's default
        /// encoding, replacing '.' with ','. Hidden rows are written too. An empty grid shows a
        /// message instead.
        /// </summary>
        private void btnExport_Click(object sender, EventArgs e)
        {
            if (dataGridLines.Rows.Count > 0)
            {
                saveFileDialog1.Title = AGK_Translation_Loader.I18n.TXT("@f2_string12");
                saveFileDialog1.Filter = AGK_Translation_Loader.I18n.TXT("@f2_string13");
                saveFileDialog1.FilterIndex = 0;
                // The suggested name is a translated prefix followed by the current date and time,
                // so repeated exports do not share a name.
                saveFileDialog1.FileName = AGK_Translation_Loader.I18n.TXT("@f2_string14") + DateTime.Now.ToString("ddMMyyyy_HHmmss");
                saveFileDialog1.DefaultExt = ".csv";
                saveFileDialog1.RestoreDirectory = true;
                if (saveFileDialog1.ShowDialog() == DialogResult.OK)
                {
                    // Open the file stream for writing
                    StreamWriter _writer = new StreamWriter(new FileStream(saveFileDialog1.FileName, System.IO.FileMode.Create), Encoding.Default);
                    // The header line is built from the column titles, trimmed and joined with
                    // ';'.
                    string linha = "";
                    for (int i = 0; i < dataGridLines.Columns.Count; i++)
                    {
                        if (linha != "") { linha += ";"; }
                        linha += dataGridLines.Columns[i].HeaderText.Trim();
                    }
                    // Replacing '.' with ',' gives decimal commas. Example: "12.50" becomes
                    // "12,50"; dots inside headers change too.
                    _writer.WriteLine(linha.Replace('.', ','));

                    // Loop through data 
                    for (int i = 0; i < dataGridLines.Rows.Count; i++)
                    {
                        linha = "";
                        for (int j = 0; j < dataGridLines.Columns.Count; j++)
                        {
                            if (linha != "") { linha += ";"; }
                            // Cells are written as the formatted strings from RELATORIO_LINHAS,
                            // one line per row.
                            linha += dataGridLines.Rows[i].Cells[j].Value.ToString();
                        }
                        _writer.WriteLine(linha.Replace('.', ','));
                    }

                    // Close File
                    _writer.Close();
                }
            }
            else
            {
                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string22"), AGK_Translation_Loader.I18n.TXT("@f2_string17"));
                return;
            }
        }

        /// <summary>
        /// Toggles a lime mark on each selected row: lime rows are cleared, unmarked rows become
        /// lime, and gold rows stay as they are. The selection is then cleared so that the colours
        /// show.
        /// </summary>
        private void button4_Click(object sender, EventArgs e)
        {
            Color CORR = Color.Empty;
            for (int u = 0; u < dataGridLines.SelectedRows.Count; u++)
            {
                int rShow = dataGridLines.SelectedRows[u].Index;
                // The row's own background decides the new colour; any colour other than lime or
                // gold is treated as unmarked.
                if (dataGridLines.Rows[rShow].DefaultCellStyle.BackColor == Color.Lime)
                {
                    CORR = Color.Empty;
                }
                else if (dataGridLines.Rows[rShow].DefaultCellStyle.BackColor == Color.Gold)
                {
                    CORR = Color.Gold;
                }
                else
                {
                    CORR = Color.Lime;
                }
                for (int j = 0; j < dataGridLines.ColumnCount; j++)
                {
                    // Gold rows are never recoloured, so the highlights from RELATORIO_LINHAS
                    // survive marking.
                    if (CORR != Color.Gold)
                    {
                        dataGridLines.Rows[rShow].DefaultCellStyle.BackColor = CORR;
                        dataGridLines.Rows[rShow].DefaultCellStyle.ForeColor = Color.Black;
                    }
                }
            }
            dataGridLines.ClearSelection();
            return;
        }

        /// <summary>
        /// Hides or shows every row that has no row colour, so gold and lime rows always stay
        /// visible. Each click flips the visibility of those rows.
        /// </summary>
        private void btnCollapseExpand_Click(object sender, EventArgs e)
        {
            for (int j = 0; j < dataGridLines.Rows.Count; j++)
            {
                // The current row is skipped because a bound DataGridView does not allow its
                // current row to be hidden.
                if (dataGridLines.Rows[j].DefaultCellStyle.BackColor == Color.Empty && dataGridLines.Rows[j]!= dataGridLines.CurrentRow)
                {
                    if (dataGridLines.Rows[j].Visible)
                    {
                        dataGridLines.Rows[j].Visible = false;

                    }
                    else
                    {
                        dataGridLines.Rows[j].Visible = true;
                    }
                }
            }
        }
        /// <summary>
        /// Places the grid as an AutoCAD table at a picked point: a title row, a header row, then
        /// one row per grid row, hidden rows included. Cancelling the point prompt adds nothing.
        /// </summary>
        public void CriaTab(DataGridView dg)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = acadApp.DocumentManager.MdiActiveDocument;
            Database DDBASE = doc.Database;
            PromptPointResult pPtRes = doc.Editor.GetPoint(AGK_Translation_Loader.I18n.TXT("@f2_string15"));
            if (pPtRes.Status == PromptStatus.OK)
            {
                Autodesk.AutoCAD.DatabaseServices.Table table = new Autodesk.AutoCAD.DatabaseServices.Table();
                table.TableStyle = DDBASE.Tablestyle;
                // Two extra rows hold the title and the column headers, so data row i goes to
                // table row i + 2.
                table.SetSize(dg.Rows.Count + 2, dg.ColumnCount);

                // Every row is 3 units high and every column 15 units wide, with text height 1 in
                // every cell.
                table.SetRowHeight(3);

                table.SetColumnWidth(15);

                // Set the position of the table
                table.Position = pPtRes.Value;

                // The title sits in the first cell of row 0.
                table.Cells[0, 0].TextHeight = 1;
                table.Cells[0, 0].TextString = AGK_Translation_Loader.I18n.TXT("@f2_string16");
                table.Cells[0, 0].Alignment = CellAlignment.MiddleCenter;

                for (int i = 0; i < dg.Columns.Count; i++)
                {
                    table.Cells[1, i].TextHeight = 1;
                    table.Cells[1, i].TextString = dg.Columns[i].HeaderText.ToString();
                    table.Cells[1, i].Alignment = CellAlignment.MiddleCenter;
                }

                for (int i = 0; i < dg.Rows.Count; i++)
                {
                    for (int j = 0; j < dg.ColumnCount; j++)
                    {
                        // Set contents for data cells
                        table.Cells[i + 2, j].TextHeight = 1;
                        // Cell values are the grid's formatted strings.
                        table.Cells[i + 2, j].TextString = dg.Rows[i].Cells[j].Value.ToString();
                        table.Cells[i + 2, j].Alignment = CellAlignment.MiddleCenter;
                    }
                }

                // Generate the layout/graphics for the table
                table.GenerateLayout();

                // The table is built in memory first and is added to model space only in this
                // transaction.
                Transaction tr = doc.TransactionManager.StartTransaction();

                using (tr)
                {
                    // Open the Block table for read
                    BlockTable acBlkTbl;
                    acBlkTbl = (BlockTable)doc.Database.BlockTableId.GetObject(OpenMode.ForRead);

                    // Open the Block table record Model space for write
                    BlockTableRecord acBlkTblRec;
                    acBlkTblRec = (BlockTableRecord)
                                  acBlkTbl[BlockTableRecord.ModelSpace].GetObject(OpenMode.ForWrite);

                    // Add Table object to the drawing and end transaction
                    acBlkTblRec.AppendEntity(table);
                    tr.AddNewlyCreatedDBObject(table, true);
                    tr.Commit();
                }
            }
        }
        /// <summary>
        /// Draws two polar curves around a picked point, one vertex per grid row at that row's
        /// angle. The green curve's radius is the value in the second-to-last column, which in
        /// RELATORIO_LINHAS's layout is the share above the maximum slope. The yellow curve's
        /// radius is the total length scaled between vMINLEN and vMAXLEN.
        /// </summary>
        public void CriaGra(DataGridView dg, double MAXLEN, double MINLEN)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = acadApp.DocumentManager.MdiActiveDocument;
            Database DDBASE = doc.Database;
            PromptPointResult pPtRes = doc.Editor.GetPoint(AGK_Translation_Loader.I18n.TXT("@f2_string15"));
            if (pPtRes.Status == PromptStatus.OK)
            {
                Point3d PT3D = pPtRes.Value;
                Point2d pco = new Point2d(PT3D.X, PT3D.Y);

                Database acCurDb = acadApp.DocumentManager.MdiActiveDocument.Database;
                using (Transaction tr = acadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                {
                    BlockTable acBlkTbl = (BlockTable)tr.GetObject(acCurDb.BlockTableId, OpenMode.ForRead);
                    BlockTableRecord acBlkTblRec = (BlockTableRecord)tr.GetObject(acBlkTbl[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

                    Polyline acPoly = new Polyline();
                    for (int i = 0; i < dg.Rows.Count; i++)
                    {
                        // Column 0 holds the angle in degrees; it is turned into radians here.
                        double ang = Convert.ToDouble(dg.Rows[i].Cells[0].Value) / 180.0 * Math.PI;
                        // The second-to-last column's value is used directly as the radius in
                        // drawing units.
                        double mel = Convert.ToDouble(dg.Rows[i].Cells[dg.ColumnCount - 2].Value);
                        Point2d aplinha = new Point2d((pco.X + (mel * Math.Cos(ang))), (pco.Y + (mel * Math.Sin(ang))));

                        acPoly.AddVertexAt(i, new Point2d(aplinha.X, aplinha.Y), 0, 1, 1);
                        acPoly.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 3);
                    }
                    acBlkTblRec.AppendEntity(acPoly);
                    tr.AddNewlyCreatedDBObject(acPoly, true);


                    Polyline acPoly2 = new Polyline();
                    for (int i = 0; i < dg.Rows.Count; i++)
                    {
                        double ang = Convert.ToDouble(dg.Rows[i].Cells[0].Value) / 180.0 * Math.PI;
                        // The total length is scaled to 0–100 between the stored minimum and
                        // maximum. Example: 750 with a minimum of 500 and a maximum of 1000 gives
                        // a radius of 50.
                        double mel2 = ((Convert.ToDouble(dg.Rows[i].Cells[1].Value)) - vMINLEN) / (vMAXLEN - vMINLEN) * 100;
                        Point2d aplinha2 = new Point2d((pco.X + (mel2 * Math.Cos(ang))), (pco.Y + (mel2 * Math.Sin(ang))));

                        acPoly2.AddVertexAt(i, new Point2d(aplinha2.X, aplinha2.Y), 0, 1, 1);
                        acPoly2.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 2);
                    }
                    acBlkTblRec.AppendEntity(acPoly2);
                    tr.AddNewlyCreatedDBObject(acPoly2, true);
                    tr.Commit();
                }
            }
        }

        /// <summary>
        /// Closes the dialog as Cancel after placing the table, or shows a message when the grid is
        /// empty.
        /// </summary>
        private void btnTable_Click(object sender, EventArgs e)
        {
            if (dataGridLines.Rows.Count > 0)
            {
                // The result is set before CriaTab, and the dialog closes after the handler
                // returns.
                DialogResult = DialogResult.Cancel;
                CriaTab(dataGridLines);
                return;
            }
            else
            {
                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string23"), AGK_Translation_Loader.I18n.TXT("@f2_string17"));
                return;
            }
        }

        /// <summary>
        /// Same pattern as btnTable_Click, for the polar graph.
        /// </summary>
        private void btnGraph_Click(object sender, EventArgs e)
        {
            if (dataGridLines.Rows.Count > 0)
            {
                DialogResult = DialogResult.Cancel;
                CriaGra(dataGridLines, vMAXLEN, vMINLEN);
            }
            else
            {
                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@f2_string24"), AGK_Translation_Loader.I18n.TXT("@f2_string17"));
                return;
            }
        }

        private void txtVSpacing_MouseLeave(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Normalises the vertex spacing on leaving the box; text that cannot be parsed becomes
        /// "0", which makes faz_polilinha draw two-vertex lines.
        /// </summary>
        private void txtVSpacing_Leave(object sender, EventArgs e)
        {
            try
            {
                txtVSpacing.Text = Convert.ToDouble(txtVSpacing.Text).ToString();
            }
            catch
            {
                txtVSpacing.Text = "0";
            }
        }

        /// <summary>
        /// Saves the five parameters to a user-chosen .OTM file in the same single-line format that
        /// Form2_Load and btnCarregar_Click read. Write errors are swallowed.
        /// </summary>
        private void btnSalvar_Click(object sender, EventArgs e)
        {
            string salva = "";

            salva = salva + txtSpacing.Text + ";";
            salva = salva + txtMxSlope.Text + ";";
            // The band separators become ',' so that ';' can separate the fields.
            salva = salva + textSlopeR.Text.Replace(';', ',') + ";";
            salva = salva + txtStep.Text + ";";
            salva = salva + txtVSpacing.Text;
            SaveFileDialog sk = new SaveFileDialog();
            sk.Filter = "Parâmetros de Otimização|*.OTM";
            sk.Title = "Salvar Parâmetros de Otimização";
            sk.InitialDirectory = @"c:\teltano\agrocad\config\OTM";
            sk.ShowDialog();
            // ShowDialog's result is not checked; a cancelled dialog leaves FileName empty, and
            // nothing is written.
            if (sk.FileName != "")
            {
                try
                {
                    using (StreamWriter sw = new StreamWriter(sk.FileName))
                    {
                        sw.Write(salva);
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Loads the five parameters from the first line of a chosen .OTM file. It only fills the
        /// boxes; the analysis is not run again.
        /// </summary>
        private void btnCarregar_Click(object sender, EventArgs e)
        {
            OpenFileDialog opF = new OpenFileDialog();
            opF.Title = "Carregar Parâmetros de Otimização";
            opF.Filter = "Parâmetros de Otimização|*.OTM";
            opF.InitialDirectory = @"C:\teltano\agrocad\config\otm";
            if (opF.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    using (StreamReader sw = new StreamReader(opF.FileName))
                    {
                        // Fields are assigned in order, so a line with too few fields updates the
                        // earlier boxes before the index error is swallowed.
                        string[] linha = sw.ReadLine().Split(';');
                        txtSpacing.Text = linha[0];
                        txtMxSlope.Text = linha[1];
                        textSlopeR.Text = linha[2].Replace(',', ';');
                        txtStep.Text = linha[3];
                        txtVSpacing.Text = linha[4];
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Writes the current parameters, in the .OTM line format, to the fixed default file that
        /// Form2_Load reads. Errors are swallowed.
        /// </summary>
        private void btnPadrao_Click(object sender, EventArgs e)
        {
            string salva = "";

            salva = salva + txtSpacing.Text + ";";
            salva = salva + txtMxSlope.Text + ";";
            salva = salva + textSlopeR.Text.Replace(';', ',') + ";";
            salva = salva + txtStep.Text + ";";
            salva = salva + txtVSpacing.Text;
            try
            {
                using (StreamWriter sw = new StreamWriter(@"c:\teltano\agrocad\config\otm\default.otm"))
                {
                    sw.Write(salva);
                }
            }
            catch { }

        }

        private void txtMxSlope_TextChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Lets the user choose another surface or region without leaving the dialog: it clears the
        /// results, hides the dialog while SELSURFACE prompts, and shows it again.
        /// </summary>
        private void button5_Click(object sender, EventArgs e)
        {
            // An empty RES_OTI makes SELSURFACE prompt for a new selection instead of reusing
            // acSSet.
            RES_OTI = new List<List<double>>();
            // The data source is removed first because rows of a bound grid cannot be cleared
            // directly.
            dataGridLines.DataSource = null;
            dataGridLines.Rows.Clear();
            this.Hide();
            // The return value is ignored, so the dialog reappears even when the selection failed;
            // surfaceId then keeps its previous value unless SELSURFACE changed it.
            SELSURFACE();
            Show();
        }

    }
}
