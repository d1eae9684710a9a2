/*
 * Reads a card folder through the card interface and exports its contents as shapefiles in WGS
 * 1984 coordinates. The user first picks a .vy1 file, and InstanciaCartao opens that file's folder
 * into m_Card. AnalisaCartao then fills two checkbox trees (client > farm > field > item) and the
 * lists LCFTG (boundaries, obstacles, guidance lines, multi-tracks) and LCFTT (tasks with spatial
 * data). Import or Convert runs Importa, which maps checked leaves back to those lists through
 * TalhoesFiltrados and writes boundary and line shapefiles, then per task a point shapefile with
 * optional line and coverage shapefiles. The result is reported in retorno.txt: "1" after an
 * export completes, "0" when the form closes while _cancel is still true.
 */
using CNHVoyager2;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using Ookii.Dialogs.WinForms;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using AGK_Translation_Loader;
using Teltano.CNH;
using Teltano.FieldData;
using Teltano.IO;
using Teltano.Licensing;
using Point = Teltano.FieldData.Point;

namespace ICN1
{
    public partial class LEITURA : Form
    {
        /// <summary>
        /// Card handle created and opened by InstanciaCartao; AnalisaCartao and Importa read its
        /// farm and task collections, so both need a successfully opened card first.
        /// </summary>
        private ICNHV2Card m_Card;
        /// <summary>
        /// Set by the Import and Convert buttons just before Importa runs. True means convert only:
        /// shape logs are kept and the form stays open at the end instead of calling Utils.Exit.
        /// </summary>
        private bool _soConverte = false;
        /// <summary>
        /// Sampling step, always set together with _percent in trackBar_ValueChanged as 100 /
        /// _percent. Importa reads it only when _percent is not 100, so its initial value is never
        /// used.
        /// </summary>
        private double _fator;
        /// <summary>
        /// Name of the card folder, taken from the chosen .vy1 path in InstanciaCartao; it becomes
        /// part of every task and line shapefile name.
        /// </summary>
        private string nomeDir = string.Empty;
        /// <summary>
        /// Text that replaces every "." in generated shapefile names before the ".shp" extension is
        /// appended.
        /// </summary>
        private string _charReplace = "";
        /// <summary>
        /// Copied from Program.outputFormat at construction. When it equals "JSON", Importa clears
        /// the JSON logs instead of the shape logs.
        /// </summary>
        private string _outputFormat = Program.outputFormat;
        /// <summary>
        /// Tells LEITURA_FormClosing whether the form is closing without a completed export.
        /// Importa sets it to false only after writing "1" to retorno.txt; the close button sets it
        /// back to true.
        /// </summary>
        private bool _cancel = true;
        /// <summary>
        /// Percentage of valid samples kept per task, in steps of 10 from 10 to 100 as set by the
        /// track bar. At 100 no thinning is done; above 50 the coverage width is the plain mean
        /// width.
        /// </summary>
        private int _percent = 100;
        /// <summary>
        /// Distance limit passed to PointExtension.Distance comparisons when chaining consecutive
        /// work points into lines; a larger gap starts a new line.
        /// </summary>
        private double _distLiga = 2.5;
        /// <summary>
        /// Passed to LicenseProvider.Initialize in the constructor before the feature check.
        /// </summary>
        private string secret = "LICENSE_SECRET";

        /// <summary>
        /// Builds the controls, validates the import feature once, and loads every caption through
        /// I18n keys. A maintainer adding a control should add its caption here as well.
        /// </summary>
        public LEITURA()
        {
            InitializeComponent();
            // Initialization has to come before ValidateFeature. The result is cached in
            // authorized and is not re-checked later, so a license change takes effect only when a
            // new form is created.
            LicenseProvider.Initialize(secret, "");
            
            // Importa throws LicenseProvider.exception when this is false, so the export buttons
            // stay clickable but report the license error through the catch at the end of Importa.
            authorized = LicenseProvider.ValidateFeature("CNH-IMP");

            Text = I18n.TXT("@CNH_Leitura_Titulo") + " " + Program.APP;

            txtVersao.Text = I18n.TXT("@VERSAO") + ": " + Application.ProductVersion;

            gb0.Text = I18n.TXT("@Adapt_gb0");
            gb2.Text = I18n.TXT("@Adapt_gb2");

            btnAnalisar.Text = I18n.TXT("@CNH_Leitura_btnAnalisar");
            btnCloseL.Text = I18n.TXT("@CNH_Leitura_btnCloseL");
            btnImport.Text = I18n.TXT("@CNH_Leitura_btnImport");
            btnConvert.Text = I18n.TXT("@Adapt_btnConvert");
            btnVY1.Text = I18n.TXT("@CNH_Leitura_btnVY1");
            btnDisplays.Text = I18n.TXT("@CNH_btnDisplays");
            chkAllLines.Text = I18n.TXT("@CNH_Leitura_chkAllLines");
            chkAllTasks.Text = I18n.TXT("@CNH_Leitura_chkAllTasks");
            ckbAtt.Text = I18n.TXT("@CNH_Leitura_ckbAtt");
            ckbWorkStatus.Text = I18n.TXT("@Adapt_ckbWorkStatus");
            ckbCoverages.Text = I18n.TXT("@Adapt_ckbCoverages");
            ckbLinesSHP.Text = I18n.TXT("@Adapt_ckbLinesSHP");
            lbDistLiga.Text = I18n.TXT("@Adapt_lbDistLiga");
            lbLinhas.Text = I18n.TXT("@CNH_Leitura_lbLinhas");
            lbTasks.Text = I18n.TXT("@CNH_Leitura_lbTasks");

        }

        /// <summary>
        /// License state captured in the constructor; only the class itself can change it.
        /// </summary>
        public bool authorized { get; private set; }

        /// <summary>
        /// Every message reaching the default window procedure is first passed to the DPI helper,
        /// which may call SetUserFonts with the monitor's scale factors before normal processing
        /// continues.
        /// </summary>
        protected override void DefWndProc(ref Message m)
        {
            DPI_Per_Monitor.Check_WM_DPICHANGED_WM_NCCREATE(SetUserFonts, m, Handle);
            base.DefWndProc(ref m);
        }

        /// <summary>
        /// Rebuilds the form font at 6 pixels times the horizontal scale factor, keeping the
        /// family. For example, a factor of 1.5 gives a 9-pixel font; the vertical factor is not
        /// used.
        /// </summary>
        private void SetUserFonts(float scaleFactorX, float scaleFactorY)
        {
            Font = new Font(Font.FontFamily, 6 * scaleFactorX, GraphicsUnit.Pixel);
        }

        /// <summary>
        /// Full import: with _soConverte false, Importa clears shape logs first and ends by calling
        /// Utils.Exit after a successful run.
        /// </summary>
        private void btnImport_Click(object sender, EventArgs e)
        {
            _soConverte = false;
            Importa();
        }

        /// <summary>
        /// Convert only: Importa keeps existing shape logs, deletes Utils._arqGra at the end, and
        /// offers to open the data folder instead of exiting.
        /// </summary>
        private void btnConvert_Click(object sender, EventArgs e)
        {
            _soConverte = true;
            Importa();
        }

        /// <summary>
        /// Runs the whole export in the UI thread. It checks the license, disables controls, and
        /// collects the checked leaves of both trees. It then writes boundary, obstacle and line
        /// shapefiles for the Lines tree, and per checked task a point shapefile with optional line
        /// and coverage files. Finally it writes "1" to retorno.txt and exits or reports. Any
        /// exception falls to the outer catch, which re-enables controls and shows the message. Two
        /// bars track progress: geral across items and barraP inside each collection.
        /// </summary>
        private void Importa()
        {
            try
            {
                // Throwing here skips everything below, including disabling controls, and goes
                // straight to the outer catch.
                if (!authorized)
                    throw LicenseProvider.exception;

                // Every top-level control except the trees is disabled during the export; both the
                // normal end and the outer catch re-enable them.
                StatusControles(false);

                String CLIENTE = string.Empty;
                String FAZENDA = string.Empty;
                String TALHAO = string.Empty;


                // definir tipos de layers a serem criados
                var BoundsShp = new FeatureSet(FeatureType.Polygon);
                // Boundaries and obstacles share this polygon set; guidance lines and multi-tracks
                // share LinesShp below. Both use geographic WGS 1984, so coordinates are stored as
                // degrees of longitude and latitude.
                BoundsShp.CoordinateType = CoordinateType.Regular;
                BoundsShp.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

                // The four attribute columns exist only when ckbAtt is checked. Every later
                // DataRow assignment for these sets is guarded by the same checkbox, so the column
                // names and the writes must stay in sync.
                if (ckbAtt.Checked)
                {
                    //definir colunas do datatable do SHP            
                    BoundsShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_CLIENTE"), typeof(string)));
                    BoundsShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_FAZENDA"), typeof(string)));
                    BoundsShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_TALHAO"), typeof(string)));
                    BoundsShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_NOME"), typeof(string)));
                }

                // Line set for guidance swaths and for the obstacle entries named "Multi".
                var LinesShp = new FeatureSet(FeatureType.Line);
                LinesShp.CoordinateType = CoordinateType.Regular;
                LinesShp.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

                if (ckbAtt.Checked)
                {
                    //definir colunas do datatable do SHP            
                    LinesShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_CLIENTE"), typeof(string)));
                    LinesShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_FAZENDA"), typeof(string)));
                    LinesShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_TALHAO"), typeof(string)));
                    LinesShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_NOME"), typeof(string)));
                }

                // In JSON mode the JSON logs are always cleared. In shapefile mode the shape logs
                // are cleared only for a full import, so a convert-only run keeps earlier entries.
                if (_outputFormat != "JSON")
                {
                    if (!_soConverte)
                        Utils.ApagaLogShapes();
                }
                else
                {
                    Utils.ApagaLogsJSon();
                }

                #region ListView com Linhas e Tarefas Selecionados 
                // Each list holds the FieldTask records whose leaf nodes are checked;
                // TalhoesFiltrados picks LCFTG or LCFTT by the tree's Name.
                var LStreeLinesSelecionadas = TalhoesFiltrados(treeLines);
                var LStreeTasksSelecionadas = TalhoesFiltrados(treeTasks);

                //Barra Geral de progresso
                int numItGeral = LStreeLinesSelecionadas.Count;
                // Each non-empty selection gets one extra unit. For example, 3 lines and 2 tasks
                // give a geral maximum of (3+1)+(2+1) = 7. The lines phase advances geral once in
                // total and the task phase once per task.
                int numItTasks = LStreeTasksSelecionadas.Count;

                // The increment is applied only to a non-empty selection, so an empty tree adds
                // nothing to the maximum.
                if (numItGeral > 0)
                    numItGeral++;

                if (numItTasks > 0)
                    numItTasks++;

                //add CNH Coll                
                ICNHV2FarmColl m_Farms = m_Card.FarmCollection;

                // The geral bar is reset here for every run, so repeated conversions start from
                // zero.
                geral.Maximum = numItGeral + numItTasks;
                geral.Minimum = 0;
                geral.Value = 0;
                geral.Step = 1;


                #region Boundaries e Linha de Multi Tracks e Obstáculos
                // The lines phase walks every farm and field on the card. Each kind of geometry is
                // exported only if a matching leaf was checked in treeLines.
                if (LStreeLinesSelecionadas.Count > 0)
                {
                    label2.Text = I18n.TXT("@CNH_Leitura_status_TXT1");
                    label2.Update();

                    // CLIENTE and FAZENDA are reassigned per farm and TALHAO per field; the
                    // filters below compare them with the FieldTask values built the same way in
                    // AnalisaCartao, so both sides must apply the same ToUTF8 conversion.
                    foreach (ICNHV2Farm theFarm in m_Farms)
                    {
                        CLIENTE = theFarm.GrowerName.ToUTF8();
                        FAZENDA = theFarm.Name.ToUTF8();

                        foreach (ICNHV2Field theField in theFarm.FieldCollection)
                        {
                            TALHAO = theField.Name.ToUTF8();

                            #region Guidances
                            // barraP is reset for each guidance collection, so it shows progress
                            // within the current field only.
                            if (theField.GuidanceCollection != null)
                            {
                                ICNHV2GuidanceColl guidanceCollection = theField.GuidanceCollection;
                                // The maximum counts every guidance. A skipped duplicate or an
                                // unselected swath group does not advance the bar, so it may stop
                                // short of full.
                                barraP.Maximum = guidanceCollection.Count;
                                barraP.Minimum = 0;
                                barraP.Value = 0;
                                barraP.Step = 1;

                                for (int IDGuidance = 0; IDGuidance < guidanceCollection.Count; IDGuidance++)
                                {
                                    //pular multi-track duplicado; alguns cartões retornam a multitrack duas vezes, a segunda com o bounding box,que é duplicado pela segunda linha! 
                                    if (IDGuidance == 0 & guidanceCollection.Count > 1)
                                    {
                                        // The Count > 1 test above guarantees that index 1 exists.
                                        // When the first two entries share a SUID, only index 0 is
                                        // dropped and index 1 is still processed.
                                        if (guidanceCollection[0].SUID == guidanceCollection[1].SUID)
                                        {
                                            continue;
                                        }
                                    }

                                    ICNHV2Guidance theGuidance;
                                    theGuidance = guidanceCollection[IDGuidance];

                                    // para comparar com Listview
                                    FieldTask x = LStreeLinesSelecionadas.Where(a => a.tarefaID == theGuidance.SwathGroup).FirstOrDefault();

                                    // A guidance is exported only if some checked item has its
                                    // SwathGroup as tarefaID. The match ignores client, farm and
                                    // field, so one checked swath group exports every guidance
                                    // with that group on the card.
                                    if (x is null)
                                        continue;

                                    uint theSwathNumber; uint theSUID; string theSwathGroup;
                                    // These locals are read but not used in the export below; only
                                    // the name and the points reach the shapefile.
                                    theSwathNumber = theGuidance.SwathNumber;
                                    theSUID = theGuidance.SUID;
                                    theSwathGroup = theGuidance.SwathGroup;

                                    String theName;
                                    theName = theGuidance.Name.ToUTF8();

                                    #region ADD Linha no SHP
                                    ICNHV2SpatialPointColl theSpatialPolygon;
                                    // Every point of the guidance becomes a vertex of one
                                    // LineString, in collection order.
                                    theSpatialPolygon = theGuidance.SpatialPointCollection;

                                    //cria uma nova CoordinateList
                                    CoordinateList cListCoords = new CoordinateList();

                                    //pra cada vértice                                                               
                                    foreach (ICNHV2SpatialPoint theSpatialPoint in theSpatialPolygon)
                                    {
                                        //pega as coordenadas
                                        double dLat = theSpatialPoint.Latitude;
                                        double dLon = theSpatialPoint.Longitude;



                                        // DotSpatial coordinates take X first, so longitude goes
                                        // in X and latitude in Y, matching the WGS 1984 projection
                                        // set above.
                                        cListCoords.Add(new Coordinate(dLon, dLat));
                                    }

                                    IFeature f;
                                    //cria uma nova Poly usando a CoordinateList criada para armazenar as coordenadas do SpatialPolygon
                                    f = LinesShp.AddFeature(new LineString(cListCoords));

                                    // Attribute values are looked up by the translated column
                                    // names, which must match the names used when the columns were
                                    // added.
                                    if (ckbAtt.Checked)
                                    {
                                        //atualiza a linha dentro do DataTable                                                                      
                                        f.DataRow[I18n.TXT("@CNH_ATT_CLIENTE")] = CLIENTE;
                                        f.DataRow[I18n.TXT("@CNH_ATT_FAZENDA")] = FAZENDA;
                                        f.DataRow[I18n.TXT("@CNH_ATT_TALHAO")] = TALHAO;
                                        f.DataRow[I18n.TXT("@CNH_ATT_NOME")] = theName;
                                    }

                                    // Advances only for guidances that were actually exported.
                                    barraP.SetProgressNoAnimation(barraP.Value + 1);
                                    #endregion
                                }
                            }
                            #endregion

                            #region Boundary
                            // A field's boundaries are exported only when a checked item matches
                            // this client, farm and field, with tarefa equal to a space plus the
                            // translated BOUNDARIES text and tarefaID equal to that text. These
                            // are the exact values AnalisaCartao stores, including the leading
                            // space.
                            if (LStreeLinesSelecionadas.Where(a => a.cliente == CLIENTE & a.fazenda == FAZENDA & a.talhao == TALHAO & a.tarefa == " " + I18n.TXT("@BOUNDARIES") & a.tarefaID == I18n.TXT("@BOUNDARIES")).Count() > 0 && theField.Boundary != null)
                            {
                                ICNHV2BoundaryPolygonColl boundaryPolygonCollection;
                                boundaryPolygonCollection = theField.Boundary.BoundaryPolygonCollection;
                                // The bar maximum is the count of all boundary polygons of the
                                // field, boundary and obstacle types alike, because the loop below
                                // advances it for each one.
                                barraP.Maximum = boundaryPolygonCollection.Count;
                                barraP.Minimum = 0;
                                barraP.Value = 0;
                                barraP.Step = 1;

                                foreach (ICNHV2BoundaryPolygon theBoundaryPolygon in boundaryPolygonCollection)
                                {
                                    // Only polygons of boundary type go to BoundsShp here;
                                    // obstacle-type polygons in the same collection are handled by
                                    // the Obstacles block.
                                    if (theBoundaryPolygon.SpatialPolygon.Type == CNHV2PolygonType.CNH_BOUNDARY_POLYGON)
                                    {
                                        String theName;
                                        theName = theBoundaryPolygon.Name.ToUTF8();

                                        #region ADD Poly no SHP
                                        ICNHV2SpatialPointColl theSpatialPolygon;
                                        theSpatialPolygon = theBoundaryPolygon.SpatialPolygon.SpatialPointCollection;

                                        //cria uma nova CoordinateList
                                        CoordinateList cListCoords = new CoordinateList();

                                        //pra cada vértice                                                               
                                        foreach (ICNHV2SpatialPoint theSpatialPoint in theSpatialPolygon)
                                        {
                                            //pega as coordenadas
                                            double dLat = theSpatialPoint.Latitude;
                                            double dLon = theSpatialPoint.Longitude;

                                            cListCoords.Add(new Coordinate(dLon, dLat));
                                        }

                                        IFeature f;
                                        //cria uma nova Poly usando a CoordinateList criada para armazenar as coordenadas do SpatialPolygon
                                        f = BoundsShp.AddFeature(new Polygon(cListCoords));

                                        if (ckbAtt.Checked)
                                        {
                                            //atualiza a linha dentro do DataTable                                                                      
                                            f.DataRow[I18n.TXT("@CNH_ATT_CLIENTE")] = CLIENTE;
                                            f.DataRow[I18n.TXT("@CNH_ATT_FAZENDA")] = FAZENDA;
                                            f.DataRow[I18n.TXT("@CNH_ATT_TALHAO")] = TALHAO;
                                            f.DataRow[I18n.TXT("@CNH_ATT_NOME")] = theName;
                                        }
                                        #endregion
                                    }

                                    // Placed outside the type test, so every polygon in the
                                    // collection advances the bar, exported or not.
                                    barraP.SetProgressNoAnimation(barraP.Value + 1);
                                }
                            }
                            #endregion

                            #region Obstacles = Polígonos No Shape de Bounds
                            // The obstacle item selects two sources for the field: obstacle-type
                            // polygons in the boundary collection, and entries of the additional
                            // obstacle collection not named "Multi". Both are written as polygons
                            // into BoundsShp.
                            if (LStreeLinesSelecionadas.Where(a => a.cliente == CLIENTE & a.fazenda == FAZENDA & a.talhao == TALHAO & a.tarefa == " " + I18n.TXT("@OBSTACLES") & a.tarefaID == I18n.TXT("@OBSTACLES")).Count() > 0)
                            {
                                // Unlike the boundary block, the null test sits inside the
                                // selection test, so the obstacle collection below is still read
                                // when the field has no boundary.
                                if (theField.Boundary != null)
                                {
                                    ICNHV2BoundaryPolygonColl boundaryPolygonCollection;
                                    boundaryPolygonCollection = theField.Boundary.BoundaryPolygonCollection;
                                    barraP.Maximum = boundaryPolygonCollection.Count;
                                    barraP.Minimum = 0;
                                    barraP.Value = 0;
                                    barraP.Step = 1;

                                    foreach (ICNHV2BoundaryPolygon theBoundaryPolygon in boundaryPolygonCollection)
                                    {
                                        // Only obstacle-type polygons are exported; boundary-type
                                        // ones were handled in the previous block.
                                        if (theBoundaryPolygon.SpatialPolygon.Type == CNHV2PolygonType.CNH_OBSTACLE_POLYGON)
                                        {
                                            string theName = theBoundaryPolygon.Name.ToUTF8();

                                            #region ADD Poly no SHP
                                            ICNHV2SpatialPointColl theSpatialPolygon;
                                            theSpatialPolygon = theBoundaryPolygon.SpatialPolygon.SpatialPointCollection;

                                            //cria uma nova CoordinateList
                                            CoordinateList cListCoords = new CoordinateList();

                                            //pra cada vértice                                                               
                                            foreach (ICNHV2SpatialPoint theSpatialPoint in theSpatialPolygon)
                                            {
                                                //pega as coordenadas
                                                double dLat = theSpatialPoint.Latitude;
                                                double dLon = theSpatialPoint.Longitude;

                                                cListCoords.Add(new Coordinate(dLon, dLat));
                                            }

                                            IFeature f;
                                            //cria uma nova Poly usando a CoordinateList criada para armazenar as coordenadas do SpatialPolygon
                                            f = BoundsShp.AddFeature(new Polygon(cListCoords));

                                            if (ckbAtt.Checked)
                                            {
                                                //atualiza a linha dentro do DataTable                                                                      
                                                f.DataRow[I18n.TXT("@CNH_ATT_CLIENTE")] = CLIENTE;
                                                f.DataRow[I18n.TXT("@CNH_ATT_FAZENDA")] = FAZENDA;
                                                f.DataRow[I18n.TXT("@CNH_ATT_TALHAO")] = TALHAO;
                                                f.DataRow[I18n.TXT("@CNH_ATT_NOME")] = theName;
                                            }

                                            #endregion
                                        }

                                        barraP.SetProgressNoAnimation(barraP.Value + 1);
                                    }
                                }

                                // Obstacles from the additional interface are a separate
                                // collection from the boundary polygons. The same call is made
                                // again in the Multi block, so the two blocks read it
                                // independently.
                                ICNHV2ObstacleColl obsColl = theField.GetAdditionalInterface(CNHV2DAdditionalInterface.CNH_ADDITIONAL_INTERFACE_OBSTACLE_COLL);
                                if (obsColl != null && obsColl.Count > 0)
                                {
                                    barraP.Maximum = obsColl.Count;
                                    barraP.Minimum = 0;
                                    barraP.Value = 0;
                                    barraP.Step = 1;

                                    foreach (ICNHV2Obstacle obstacle in obsColl)
                                    {
                                        string theName = obstacle.Name.ToUTF8();

                                        // The name "Multi" marks a multi-track stored as an
                                        // obstacle; those are exported as lines by the next block,
                                        // so they are left out of the polygon set here.
                                        if (theName != "Multi")
                                        {
                                            #region ADD Poly no SHP
                                            ICNHV2SpatialPointColl theSpatialPolygon;
                                            theSpatialPolygon = obstacle.SpatialPolygon.SpatialPointCollection;

                                            //cria uma nova CoordinateList
                                            CoordinateList cListCoords = new CoordinateList();

                                            //pra cada vértice                                                               
                                            foreach (ICNHV2SpatialPoint theSpatialPoint in theSpatialPolygon)
                                            {
                                                //pega as coordenadas
                                                double dLat = theSpatialPoint.Latitude;
                                                double dLon = theSpatialPoint.Longitude;

                                                cListCoords.Add(new Coordinate(dLon, dLat));
                                            }

                                            IFeature f;
                                            //cria uma nova Poly usando a CoordinateList criada para armazenar as coordenadas do SpatialPolygon
                                            f = BoundsShp.AddFeature(new Polygon(cListCoords));

                                            if (ckbAtt.Checked)
                                            {
                                                //atualiza a linha dentro do DataTable                                                                      
                                                f.DataRow[I18n.TXT("@CNH_ATT_CLIENTE")] = CLIENTE;
                                                f.DataRow[I18n.TXT("@CNH_ATT_FAZENDA")] = FAZENDA;
                                                f.DataRow[I18n.TXT("@CNH_ATT_TALHAO")] = TALHAO;
                                                f.DataRow[I18n.TXT("@CNH_ATT_NOME")] = theName;
                                            }

                                            barraP.SetProgressNoAnimation(barraP.Value + 1);
                                            #endregion
                                        }
                                    }
                                }
                            }
                            #endregion

                            #region Multi = Linhas no Shape de linhas
                            // Multi-tracks are selected by tarefa "Multi" and the translated
                            // TRACKS text as tarefaID, matching what AnalisaCartao stores for
                            // obstacles with that name.
                            if (LStreeLinesSelecionadas.Where(a => a.cliente == CLIENTE & a.fazenda == FAZENDA & a.talhao == TALHAO & a.tarefa == "Multi" & a.tarefaID == I18n.TXT("@TRACKS")).Count() > 0)
                            {
                                ICNHV2ObstacleColl obsColl = theField.GetAdditionalInterface(CNHV2DAdditionalInterface.CNH_ADDITIONAL_INTERFACE_OBSTACLE_COLL);
                                if (obsColl != null && obsColl.Count > 0)
                                {
                                    barraP.Maximum = obsColl.Count;
                                    barraP.Minimum = 0;
                                    barraP.Value = 0;
                                    barraP.Step = 1;

                                    foreach (ICNHV2Obstacle obstacle in obsColl)
                                    {
                                        string theName = obstacle.Name.ToUTF8();

                                        // The same points that would form an obstacle polygon are
                                        // written as an open LineString into LinesShp.
                                        if (theName == "Multi")
                                        {
                                            #region ADD Linha no SHP
                                            ICNHV2SpatialPointColl theSpatialPolygon;
                                            theSpatialPolygon = obstacle.SpatialPolygon.SpatialPointCollection;

                                            //cria uma nova CoordinateList
                                            CoordinateList cListCoords = new CoordinateList();

                                            //pra cada vértice                                                               
                                            foreach (ICNHV2SpatialPoint theSpatialPoint in theSpatialPolygon)
                                            {
                                                //pega as coordenadas
                                                double dLat = theSpatialPoint.Latitude;
                                                double dLon = theSpatialPoint.Longitude;

                                                cListCoords.Add(new Coordinate(dLon, dLat));
                                            }

                                            IFeature f;
                                            //cria uma nova Poly usando a CoordinateList criada para armazenar as coordenadas do SpatialPolygon
                                            f = LinesShp.AddFeature(new LineString(cListCoords));

                                            if (ckbAtt.Checked)
                                            {
                                                //atualiza a linha dentro do DataTable                                                                      
                                                f.DataRow[I18n.TXT("@CNH_ATT_CLIENTE")] = CLIENTE;
                                                f.DataRow[I18n.TXT("@CNH_ATT_FAZENDA")] = FAZENDA;
                                                f.DataRow[I18n.TXT("@CNH_ATT_TALHAO")] = TALHAO;
                                                f.DataRow[I18n.TXT("@CNH_ATT_NOME")] = theName;
                                            }

                                            barraP.SetProgressNoAnimation(barraP.Value + 1);
                                            #endregion
                                        }
                                    }
                                }
                            }
                            #endregion
                        }
                    }

                    // One Random instance gives the file-name numbers for both shapefiles of this
                    // run.
                    Random rnd = new Random();

                    if (BoundsShp.Features.Count > 0)
                    {
                        // The name carries a number from 0 to 99. SaveAs is called with overwrite
                        // true, so a name already present in the data folder is replaced. Both the
                        // boundary and the line file are saved only when they received at least
                        // one feature.
                        String fileName = "CNH_BND-" + rnd.Next(0, 100).ToString() + ".shp";
                        label2.Text = I18n.TXT("@CNH_Leitura_status_TXT2") + " \"" + fileName + "\"...";
                        label2.Update();

                        // Utils._DadosPath is the output folder for every file this form writes,
                        // including retorno.txt.
                        String BndSaveFilename = Path.Combine(Utils._DadosPath, fileName);

                        //tenta gravar o shp ou avisa em caso de erro
                        try
                        {
                            BoundsShp.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                            // After a successful save the path is recorded through
                            // Utils.GravaNomeSHP. A failed save only shows a warning with the
                            // path, and the export goes on.
                            BoundsShp.SaveAs(BndSaveFilename, true);
                            Utils.GravaNomeSHP(BndSaveFilename);
                        }
                        catch
                        {
                            MessageBox.Show(I18n.TXT("@CNH_Leitura_stauts_TXT3") + ":" +
                                "\n\n" + BndSaveFilename, I18n.TXT("@CNH_Leitura_Erro"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }

                        // Releasing the set lets the explicit GC.Collect calls later reclaim its
                        // memory.
                        BoundsShp = null;
                    }

                    // Saved independently of the polygon set; either file can exist without the
                    // other.
                    if (LinesShp.Features.Count > 0)
                    {

                        String fileName = "CNH_LIN-" + rnd.Next(0, 100).ToString() + ".shp";
                        label2.Text = I18n.TXT("@CNH_Leitura_status_TXT2") + " \"" + fileName + "\"...";
                        label2.Update();

                        String LinSaveFilename = Path.Combine(Utils._DadosPath, fileName);

                        //tenta gravar o shp ou avisa em caso de erro
                        try
                        {
                            LinesShp.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                            LinesShp.SaveAs(LinSaveFilename, true);
                            Utils.GravaNomeSHP(LinSaveFilename);
                        }
                        catch
                        {
                            MessageBox.Show(I18n.TXT("@CNH_Leitura_stauts_TXT3") + ":" +
                                "\n\n" + LinSaveFilename, I18n.TXT("@CNH_Leitura_Erro"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }

                        LinesShp = null;
                    }

                    // The whole lines phase counts as one step of the geral bar, whatever the
                    // number of items.
                    geral.SetProgressNoAnimation(geral.Value + 1);
                }
                #endregion

                #region Tarefas
                // Read for every run, even with no task checked, because its Count is needed by
                // the final empty-card check.
                ICNHV2TaskColl m_TaskColl = m_Card.TaskCollection;
                #region Export VRA
                // Each checked task is exported into its own point FeatureSet, built, saved and
                // released inside one iteration.
                if (LStreeTasksSelecionadas.Count > 0)
                {
                    label2.Text = I18n.TXT("@CNH_Leitura_status_TXT1");
                    label2.Update();

                    foreach (var tarefa in LStreeTasksSelecionadas)
                    {
                        // The feature type is taken from a fresh Feature; the CoordinateType is
                        // switched to Z when the first point is added below.
                        var shpTarefa = new FeatureSet(new Feature().FeatureType);
                        shpTarefa.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

                        ICNHV2Task theTask = null;
                        // tarefaID holds the task SUID stored by AnalisaCartao, and the lookup
                        // fills theTask by reference.
                        m_TaskColl.IsTaskInColl(ref tarefa.tarefaID, ref theTask);

                        // useYield marks harvester or forage harvester tasks. useConvMassAndMoist
                        // is set only when such a task also defines a moisture attribute, and both
                        // must hold before the Yield column is filled.
                        bool useYield = false;
                        bool useConvMassAndMoist = false;

                        //checar se dado.shp deve ter colunas reservadas para Yield
                        if (theTask.OperationType == CNHV2OperationType.CNH_HARVESTER |
                            theTask.OperationType == CNHV2OperationType.CNH_FORAGE_HARVESTER)
                        {
                            // A harvester type alone only allows the Yield column; the column is
                            // created when the chosen sample shows a moisture attribute.
                            useYield = true;
                        }

                        // The names come from the selected FieldTask, so they are the same values
                        // shown in the tree.
                        CLIENTE = tarefa.cliente;
                        FAZENDA = tarefa.fazenda;
                        TALHAO = tarefa.talhao;
                        String NOME = tarefa.tarefa;

                        // Receives every sample of datasets 1 and up; dataset 0 drives the points,
                        // and the others are joined to it by ID_VBSafe.
                        List<ICNHV2DatasetSample> lsSamples = new List<ICNHV2DatasetSample>();

                        // Columns are defined only with attributes on. Without them the point file
                        // carries geometry only, and the per-sample attribute writes below are
                        // skipped by the same checkbox.
                        if (ckbAtt.Checked)
                        {
                            //definir colunas extras do datatable do SHP            
                            shpTarefa.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_CLIENTE"), typeof(string)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_FAZENDA"), typeof(string)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_TALHAO"), typeof(string)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn(I18n.TXT("@CNH_ATT_OPERACAO"), typeof(string)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Latitude", typeof(double)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Longitude", typeof(double)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Elevation", typeof(double)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Heading", typeof(double)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Distance", typeof(double)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Speed", typeof(double)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("GPSFixStatus", typeof(string)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("ID", typeof(int)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Satellites", typeof(int)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("SmplInt", typeof(double)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Timestamp", typeof(string)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("Width", typeof(double)));
                            shpTarefa.DataTable.Columns.Add(new DataColumn("WorkStatus", typeof(string)));

                            // Column setup reads the task's datasets. Dataset 0 supplies the base
                            // attributes, and the later datasets supply additional columns for
                            // samples with the same ID_VBSafe.
                            if (theTask.DatasetCollection.Count > 0)
                            {
                                //varrendo os datasets a partir do indice 1                            
                                for (int ids = 1; ids < theTask.DatasetCollection.Count; ids++)
                                {
                                    //pego todos os samples dos demais datasets
                                    foreach (ICNHV2DatasetSample sample in theTask.DatasetCollection[ids].DatasetSampleCollection)
                                    {
                                        // All samples of the later datasets are gathered in one
                                        // list so each point can find its partners by ID_VBSafe.
                                        lsSamples.Add(sample);
                                    }
                                }

                                // Dataset 0 is the reference: its samples become the shapefile
                                // points and its attributes define the first group of columns.
                                ICNHV2Dataset theDS = theTask.DatasetCollection[0];

                                // Column discovery needs at least one sample in dataset 0;
                                // otherwise only the fixed columns exist.
                                if (theDS != null && theDS.DatasetSampleCollection.Count > 0)
                                {
                                    ICNHV2DatasetSample DS;
                                    //teste para garantir samples aleatorios validos para todos os datasets
                                    int it = 0;
                                    // Searches dataset 0 in order for the first sample that has
                                    // partners in every other dataset, so that the columns defined
                                    // from it cover all datasets.
                                    var flagOK = false;
                                    while (!flagOK)
                                    {
                                        ICNHV2DatasetSample dscTemp = theDS.DatasetSampleCollection[it];

                                        // A sample qualifies when the number of partners with its
                                        // ID_VBSafe is at least the number of other datasets. For
                                        // example, with 3 datasets a sample needs 2 matches; with
                                        // a single dataset the threshold is 0 and index 0 is taken
                                        // at once.
                                        if (lsSamples.FindAll(x => x.ID_VBSafe == dscTemp.ID_VBSafe).Count < theTask.DatasetCollection.Count - 1)
                                        {
                                            it++;
                                        }
                                        else
                                        {
                                            flagOK = true;
                                        }
                                    }

                                    // The chosen sample is used only to learn which attributes
                                    // exist; its values are not written here.
                                    DS = theDS.DatasetSampleCollection[it];

                                    // Each attribute of the chosen sample becomes one double
                                    // column, except absolute elevation, fix-quality time and
                                    // timestamp, which are skipped both here and when values are
                                    // written.
                                    if (DS != null)
                                    {
                                        //definir colunas do datatable do SHP            
                                        foreach (ICNHV2Attribute Atribute in DS.AttributeCollection)
                                        {
                                            //ignora colunas que nao fazem sentido
                                            if (!(Atribute.Type == CNHV2AttributeType.CNH_AT_ABS_ELEVATION |
                                                Atribute.Type == CNHV2AttributeType.CNH_AT_TIME_FIX_QUALITY |
                                                Atribute.Type == CNHV2AttributeType.CNH_AT_TIMESTAMP))
                                            {
                                                // The column name is the enum name minus its first
                                                // 18 characters; names shorter than 19 characters
                                                // are kept whole. For example, a 25-character enum
                                                // name yields its last 7 characters.
                                                string atr = Atribute.Type.ToString();
                                                string atrN = Atribute.Type.ToString();

                                                if (atr.Length >= 19)
                                                {
                                                    atrN = atr.Substring(18);
                                                }

                                                //raw mass não tem acento no shp
                                                if (Atribute.Type == CNHV2AttributeType.CNH_AT_RAW_MASS)
                                                {
                                                    // Raw mass gets a fixed column name; the value
                                                    // writes below apply the same rename, so the column
                                                    // and the values agree.
                                                    atrN = "RawMass";
                                                }

                                                // Adding a column name that already exists in the
                                                // DataTable throws, so each attribute type is
                                                // expected once across the chosen sample and its
                                                // partners.
                                                shpTarefa.DataTable.Columns.Add(new DataColumn(atrN, typeof(double)));

                                                //se colhedora, checar se existe Yield ou Massa e Humidade para criar coluna extra "Yield"
                                                if (useYield && Atribute.Type == CNHV2AttributeType.CNH_AT_MOISTURE)
                                                {
                                                    // The Yield column is created next to the moisture
                                                    // column, and the flag later allows it to be filled.
                                                    useConvMassAndMoist = true;
                                                    shpTarefa.DataTable.Columns.Add(new DataColumn("Yield", typeof(double)));
                                                }
                                            }
                                        }
                                    }

                                    // Partners of the chosen sample in the later datasets add
                                    // their own attribute columns with the same naming and skip
                                    // rules.
                                    List<ICNHV2DatasetSample> lsSamplesDS = lsSamples.FindAll(x => x.ID_VBSafe == DS.ID_VBSafe);

                                    foreach (ICNHV2DatasetSample TS in lsSamplesDS)
                                    {
                                        if (TS != null)
                                        {
                                            //definir colunas do datatable do SHP            
                                            foreach (ICNHV2Attribute Atribute in TS.AttributeCollection)
                                            {
                                                // Same skip list as for dataset 0, written as a
                                                // switch; any other attribute type adds a column.
                                                switch (Atribute.Type)
                                                {

                                                    //ignora colunas que nao fazem sentido
                                                    case CNHV2AttributeType.CNH_AT_ABS_ELEVATION:
                                                    case CNHV2AttributeType.CNH_AT_TIME_FIX_QUALITY:
                                                    case CNHV2AttributeType.CNH_AT_TIMESTAMP:
                                                        break;

                                                    default:
                                                        {
                                                            string atr = Atribute.Type.ToString();
                                                            string atrN = Atribute.Type.ToString();

                                                            if (atr.Length >= 19)
                                                            {
                                                                atrN = atr.Substring(18);
                                                            }

                                                            //raw mass não tem acento no shp
                                                            if (Atribute.Type == CNHV2AttributeType.CNH_AT_RAW_MASS)
                                                            {
                                                                atrN = "RawMass";
                                                            }

                                                            // The partner's columns are added after those of
                                                            // dataset 0, so column order follows dataset order.
                                                            shpTarefa.DataTable.Columns.Add(new DataColumn(atrN, typeof(double)));

                                                            //se colhedora, checar se existe Yield ou Massa e Humidade para criar coluna extra "Yield"
                                                            if (useYield && Atribute.Type == CNHV2AttributeType.CNH_AT_MOISTURE)
                                                            {
                                                                useConvMassAndMoist = true;
                                                                shpTarefa.DataTable.Columns.Add(new DataColumn("Yield", typeof(double)));
                                                            }

                                                            break;
                                                        }
                                                }
                                            }
                                        }
                                    }
                                }

                            }
                        }

                        #region
                        try
                        {
                            label1.Text = "Item: " + CLIENTE + " - " + FAZENDA + " - " + TALHAO + " : " + NOME;
                        }
                        catch
                        {
                            label1.Text = "Item: " + CLIENTE + " - " + FAZENDA + " - " + TALHAO + " : " + I18n.TXT("@CNH_ATT_OPERACAO");
                        }

                        label1.Update();

                        // A task with no datasets still advances geral and writes no files.
                        var DatasetsCollection = theTask.DatasetCollection;

                        // continue skips the saving code, so no point, line or coverage file is
                        // made for this task.
                        if (DatasetsCollection.Count == 0)
                        {
                            geral.SetProgressNoAnimation(geral.Value + 1);
                            continue;
                        }

                        // lsLinhas gathers the chained work-point lines; PtsCov and LWidth are
                        // parallel lists of point position and width used for the coverage file.
                        var lsLinhas = new List<LINHAS>();
                        var PtsCov = new List<Point>();
                        var LWidth = new List<double>();

                        ICNHV2Dataset theDataset;
                        // Only dataset 0 provides point geometry; later datasets contribute
                        // attribute values only.
                        theDataset = DatasetsCollection[0];

                        // Counts samples that pass the work-status filter; the thinning rule below
                        // uses it.
                        int k = 0;
                        if (theDataset.DatasetSampleCollection.Count > 0)
                        {
                            // barraP's maximum is the full sample count, but only samples that
                            // pass the filter and the thinning advance it.
                            barraP.Minimum = 0;
                            barraP.Maximum = theDataset.DatasetSampleCollection.Count;
                            barraP.Value = 0;
                            barraP.Step = 1;

                            // linha is the line being built and ptAnt the last work point added. A
                            // null ptAnt means the next work point starts a new line.
                            var linha = new List<Point>();
                            Point ptAnt = null;

                            // Points are processed in collection order. The line chaining relies
                            // on that order, as it compares each point only with the previous one.
                            foreach (ICNHV2DatasetSample theDataSample in theDataset.DatasetSampleCollection)
                            {

                                //só usa pontos válidos
                                if (ckbWorkStatus.Checked || theDataSample.WorkStatus == CNHV2WorkStatusType.CNH_WS_OK)
                                {
                                    // The counter increases before thinning, so a skipped sample
                                    // still takes up a position in the pattern.
                                    k++;

                                    // Thinning applies only when the track bar is below 100%.
                                    if (_percent != 100)
                                    {
                                        // A sample is kept when k modulo _fator lies in (0, 1].
                                        // For example, at 50% _fator is 2: k=1 gives 1 and is
                                        // kept, k=2 gives 0 and is skipped, k=3 gives 1 and is
                                        // kept, so every other sample remains.
                                        double y = k % _fator;
                                        if (y == 0 | y > 1)
                                        {
                                            continue;
                                        }
                                    }

                                    //carrega pontos SHP Linha
                                    if (ckbLinesSHP.Checked)
                                    {
                                        // Points for the optional line shapefile are built only
                                        // when ckbLinesSHP is checked; the point shapefile is
                                        // filled regardless.
                                        var ponto = new Point(theDataSample.Longitude, theDataSample.Latitude);

                                        // Only work-status-OK samples join a line. Any other
                                        // status closes the current line when it already has two
                                        // or more points.
                                        if (theDataSample.WorkStatus == CNHV2WorkStatusType.CNH_WS_OK)
                                        {
                                            if (ptAnt != null)
                                            {
                                                // Example with _distLiga 2.5: A starts linha as [A];
                                                // B at distance 1.0 gives [A, B]; C at distance 5.0
                                                // closes [A, B] into lsLinhas, clears linha and
                                                // makes C the reference, so a close point D then
                                                // gives [C, D].
                                                if (PointExtension.Distance(ponto, ptAnt) < _distLiga)
                                                {
                                                    if (linha.Count == 0)
                                                        linha.Add(ptAnt);

                                                    linha.Add(ponto);
                                                    ptAnt = ponto;
                                                }
                                                else
                                                {
                                                    // A gap always closes the current list, even one
                                                    // with fewer than two points; ToSHP_Linhas skips
                                                    // such short lines when writing.
                                                    lsLinhas.Add(new LINHAS(linha, NOME));
                                                    linha = new List<Point>();
                                                    ptAnt = ponto;
                                                }
                                            }
                                            else
                                            {
                                                // First work point after the start or after a reset
                                                // begins the new line directly.
                                                linha.Add(ponto);
                                                ptAnt = ponto;
                                            }
                                        }
                                        else
                                        {
                                            // With one point or none the list is kept, and ptAnt
                                            // keeps its value, so chaining can continue after the
                                            // non-OK sample.
                                            if (linha.Count > 1)
                                            {
                                                lsLinhas.Add(new LINHAS(linha, NOME));
                                                linha = new List<Point>();
                                                ptAnt = null;
                                            }
                                        }
                                    }
                                    //deixa pontos Shapes                                                   
                                    shpTarefa.CoordinateType = CoordinateType.Z;
                                    // Each kept sample becomes a 3D point with longitude as X,
                                    // latitude as Y and elevation as Z.
                                    DotSpatial.Topology.Point zi = new DotSpatial.Topology.Point(0, 0, 0);
                                    zi.X = theDataSample.Longitude;
                                    zi.Y = theDataSample.Latitude;
                                    zi.Z = theDataSample.Elevation;

                                    IFeature f;
                                    // AddFeature gives back the feature whose DataRow is filled
                                    // below when attributes are on.
                                    f = shpTarefa.AddFeature(zi);

                                    //adiciona pontos para coberturas
                                    PtsCov.Add(new Point(zi.X, zi.Y, zi.Z));
                                    // Every kept sample adds one point and one width, so PtsCov
                                    // and LWidth stay the same length for ToSHP_Coverages.
                                    LWidth.Add(theDataSample.Width);

                                    // The fixed columns are filled from the sample itself.
                                    // Elevation and Distance are stored as strings into double
                                    // columns and converted by the DataTable.
                                    if (ckbAtt.Checked)
                                    {
                                        //preenche colunas extras
                                        //atualiza a tabela atual da linha recém criada em DataTableSHP                            
                                        f.DataRow[I18n.TXT("@CNH_ATT_CLIENTE")] = CLIENTE;
                                        f.DataRow[I18n.TXT("@CNH_ATT_FAZENDA")] = FAZENDA;
                                        f.DataRow[I18n.TXT("@CNH_ATT_TALHAO")] = TALHAO;
                                        f.DataRow[I18n.TXT("@CNH_ATT_OPERACAO")] = NOME;
                                        f.DataRow["Latitude"] = theDataSample.Latitude;
                                        f.DataRow["Longitude"] = theDataSample.Longitude;
                                        f.DataRow["Elevation"] = theDataSample.Elevation.ToString();
                                        f.DataRow["Heading"] = theDataSample.Heading;
                                        f.DataRow["Distance"] = theDataSample.Distance.ToString();

                                        // 3.6 and 2.2369418519393043 are the factors that turn
                                        // metres per second into km/h and mph. For languages other
                                        // than English the first factor is used; for example, a
                                        // value of 2.5 gives 9 for km/h.
                                        if (I18n.language != "en")
                                            f.DataRow["Speed"] = (theDataSample.Distance * 3.6).ToString();
                                        else
                                            f.DataRow["Speed"] = (theDataSample.Distance * 2.2369418519393043).ToString();

                                        // Enum names of 18 or more characters lose their first 17
                                        // characters; shorter names are written whole.
                                        if (theDataSample.GPSFixStatus.ToString().Length >= 18)
                                            f.DataRow["GPSFixStatus"] = theDataSample.GPSFixStatus.ToString().Substring(17);
                                        else
                                            f.DataRow["GPSFixStatus"] = theDataSample.GPSFixStatus.ToString();

                                        // ID, Satellites, SmplInt and Width are copied as they
                                        // are; Timestamp is written as text.
                                        f.DataRow["ID"] = theDataSample.ID;
                                        f.DataRow["Satellites"] = theDataSample.NumSatellites;
                                        f.DataRow["SmplInt"] = theDataSample.SamplingInterval;
                                        f.DataRow["Timestamp"] = theDataSample.Timestamp.ToString();
                                        f.DataRow["Width"] = theDataSample.Width;
                                        // The status name is written without its first 19
                                        // characters.
                                        f.DataRow["WorkStatus"] = theDataSample.WorkStatus.ToString().Substring(19);

                                        //raw data
                                        double massR = -9999;
                                        // -9999 marks "not seen yet" for raw mass and moisture;
                                        // Yield is computed only when both were found in this
                                        // sample or its partners.
                                        double massM = -9999;

                                        //pra cada atributo do dataset sample
                                        foreach (ICNHV2Attribute theAttribute in theDataSample.AttributeCollection)
                                        {
                                            //ignora colunas que nao fazem sentido
                                            if (!(theAttribute.Type == CNHV2AttributeType.CNH_AT_ABS_ELEVATION |
                                                theAttribute.Type == CNHV2AttributeType.CNH_AT_TIME_FIX_QUALITY |
                                                theAttribute.Type == CNHV2AttributeType.CNH_AT_TIMESTAMP))
                                            {
                                                // Column names are derived exactly as when the
                                                // columns were created, so each value lands in its
                                                // own column.
                                                string atr = theAttribute.Type.ToString();
                                                string atrN = theAttribute.Type.ToString();

                                                if (atr.Length >= 19)
                                                {
                                                    atrN = atr.Substring(18);
                                                }

                                                // A value of -1 is stored as 0.
                                                Double deAttributeValue = theAttribute.Value;

                                                if (deAttributeValue == -1)
                                                {
                                                    deAttributeValue = 0;
                                                }

                                                //converte para tacha/ha
                                                if (theAttribute.Type == CNHV2AttributeType.CNH_AT_WET_MASS |
                                                    theAttribute.Type == CNHV2AttributeType.CNH_AT_CLEAN_MASS)
                                                {
                                                    // Wet and clean mass are multiplied by 10000, the
                                                    // number of square metres in a hectare; for example
                                                    // 0.0008 becomes 8.
                                                    deAttributeValue *= 10000;
                                                }

                                                //raw mass não tem acento no shp
                                                if (theAttribute.Type == CNHV2AttributeType.CNH_AT_RAW_MASS)
                                                {
                                                    atrN = "RawMass";
                                                    // The raw mass value is also kept for the Yield
                                                    // formula, after the -1 replacement.
                                                    massR = deAttributeValue;
                                                }

                                                if (theAttribute.Type == CNHV2AttributeType.CNH_AT_MOISTURE)
                                                {
                                                    // Moisture is kept as a percentage for the Yield
                                                    // formula.
                                                    massM = deAttributeValue;
                                                }

                                                // The column must already exist. If this attribute
                                                // type was not on the sample used to define the
                                                // columns, the indexer throws and the outer catch
                                                // ends the export.
                                                f.DataRow[atrN] = deAttributeValue;
                                            }
                                        }

                                        //varrendo os demais datasaets
                                        List<ICNHV2DatasetSample> lsSamplesDS = lsSamples.FindAll(x => x.ID_VBSafe == theDataSample.ID_VBSafe);

                                        // Partner samples from the later datasets fill their
                                        // columns on the same point feature.
                                        foreach (ICNHV2DatasetSample TS in lsSamplesDS)
                                        {
                                            foreach (ICNHV2Attribute theAttribute in TS.AttributeCollection)
                                            {
                                                //ignora colunas que nao fazem sentido
                                                if (!(theAttribute.Type == CNHV2AttributeType.CNH_AT_ABS_ELEVATION |
                                                theAttribute.Type == CNHV2AttributeType.CNH_AT_TIME_FIX_QUALITY |
                                                theAttribute.Type == CNHV2AttributeType.CNH_AT_TIMESTAMP))
                                                {
                                                    string atr = theAttribute.Type.ToString();
                                                    string atrN = theAttribute.Type.ToString();

                                                    if (atr.Length >= 19)
                                                    {
                                                        atrN = atr.Substring(18);
                                                    }

                                                    // Partner values are read through their text:
                                                    // "False" becomes 0, "True" becomes 1, and anything
                                                    // else is parsed as a number. A failed parse leaves
                                                    // 0, and -1 is then also turned into 0.
                                                    double deAttributeValue = -1;
                                                    if (theAttribute.Value.ToString() == "False")
                                                    {
                                                        deAttributeValue = 0;
                                                    }
                                                    else
                                                    {
                                                        if (theAttribute.Value.ToString() == "True")
                                                        {
                                                            deAttributeValue = 1;
                                                        }
                                                        else
                                                        {
                                                            // The parse uses the current culture, so the decimal
                                                            // separator must follow the machine's settings.
                                                            Double.TryParse(theAttribute.Value.ToString(),out deAttributeValue);
                                                        }
                                                    }

                                                    // Same rule as for dataset 0: -1 is stored as 0.
                                                    if (deAttributeValue == -1)
                                                    {
                                                        deAttributeValue = 0;
                                                    }

                                                    //raw mass não tem acento no shp
                                                    if (theAttribute.Type == CNHV2AttributeType.CNH_AT_RAW_MASS)
                                                    {
                                                        atrN = "RawMass";
                                                        // A raw mass or moisture value from a partner
                                                        // replaces one taken from dataset 0.
                                                        massR = deAttributeValue;
                                                    }

                                                    if (theAttribute.Type == CNHV2AttributeType.CNH_AT_MOISTURE)
                                                    {
                                                        massM = deAttributeValue;
                                                    }

                                                    // Partner attributes write into the columns created
                                                    // from the chosen sample's partners; an attribute
                                                    // type not created there throws into the outer
                                                    // catch.
                                                    f.DataRow[atrN] = deAttributeValue;

                                                }
                                            }

                                            //remove pra não virar GIGAGB de memória devido aos loops, afinal a cada sample desse vai ser load de samples
                                            lsSamples.Remove(TS);
                                        }

                                        //preenche produção
                                        if (useYield && useConvMassAndMoist && massR != -9999 && massM != -9999)
                                        {
                                            // Yield is raw mass less its moisture share: with raw
                                            // mass 10 and moisture 15, 10 - 10 × 0.15 = 8.5.
                                            double Produtividade = massR - ((massR * (massM / 100)));
                                            f.DataRow["Yield"] = Produtividade;
                                        }

                                    }

                                    // The bar advances only for samples that reached this point;
                                    // thinned and filtered samples leave it short.
                                    barraP.SetProgressNoAnimation(barraP.Value + 1);
                                }
                            }

                            //termina a última linha
                            if (linha.Count > 0)
                            {
                                // The last open line is kept even with one point; it is filtered
                                // out later by the point-count check in ToSHP_Linhas.
                                lsLinhas.Add(new LINHAS(linha, NOME));
                            }

                            //deleta a lista
                            linha = null;
                        }

                        //linhas
                        if (lsLinhas.Count > 0)
                        {
                            // Every line of this task goes to one shapefile named after the first
                            // line's product, which is the task text NOME.
                            ToSHP_Linhas(lsLinhas, CLIENTE, FAZENDA, TALHAO, I18n.TXT("@Adapt_suf_LINHAS"), FeatureType.Line);
                        }

                        //salva shp
                        if (shpTarefa.Features.Count > 0)
                        {
                            // TreatColumns gets the current column names. When it returns true,
                            // columns are renamed by position, so lsTemp2 has to list the names in
                            // the same order and no longer than the column collection.
                            if (ckbAtt.Checked)
                            {
                                List<string> lsTemp = new List<string>();
                                List<string> lsTemp2 = new List<string>();

                                foreach (DataColumn col in shpTarefa.DataTable.Columns)
                                {
                                    lsTemp.Add(col.ToString());
                                }
                                // When it returns false the original column names stay.
                                if (Teltano.Utils.Database.TreatColumns(lsTemp.ToArray(), out lsTemp2))
                                {
                                    int i = 0;
                                    while (i < lsTemp2.Count)
                                    {
                                        // Renames only; the values already written under the old
                                        // names stay in place.
                                        shpTarefa.DataTable.Columns[i].ColumnName = lsTemp2[i];
                                        i++;
                                    }
                                }
                            }

                            string fileName;
                            // The task name is reused with "-" replaced by "_", ":" by "-" and "/"
                            // by "-". NOME changes here, after the attribute and line writes, so
                            // those still use the tree text.
                            NOME = theTask.Name.ToUTF8().Replace("-", "_").Replace(":", "-").Replace("/", "-");

                            // The name is laid out as "<task>
                            // <operation>_[field]-[farm]-[client]_<folder>_CNH". For example, task
                            // "T-1", operation "Plant", field F, farm M, client C and folder D
                            // give "T_1 Plant_[F]-[M]-[C]_D_CNH".
                            fileName = NOME + " " + theTask.OperationName.ToUTF8() + "_";
                            fileName += "[" + TALHAO + "]-" + "[" + FAZENDA + "]" + "-" + "[" + CLIENTE + "]";


                            // nomeDir adds the card folder name so that exports from different
                            // cards can be told apart.
                            fileName += "_" + nomeDir + "_CNH";

                            // Dots are replaced before ".shp" is appended, so only the extension
                            // dot remains; RemoveInvalidFilenameChars then strips characters not
                            // allowed in a Windows file name.
                            fileName = fileName.Replace("/", "-").Replace(".", _charReplace);
                            fileName = Teltano.IO.IO.RemoveInvalidFilenameChars(fileName);
                            // The translated points suffix is also the marker that ToSHP_Coverages
                            // replaces to derive the coverage file name.
                            fileName += " - " + I18n.TXT("@Adapt_suf_PONTOS") + ".shp";
                            // Existing files with the same name are overwritten by SaveAs below.
                            fileName = Path.Combine(Utils._DadosPath, fileName);

                            //tenta gravar o shp ou avisa em caso de erro
                            try
                            {
                                shpTarefa.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                                // A failed save shows a warning with the path and the exception
                                // message; the coverage file is then not written either.
                                shpTarefa.SaveAs(fileName, true);
                                Utils.GravaNomeSHP(fileName);

                                if (ckbCoverages.Checked)
                                {
                                    // The coverage file gets the point file's DataTable, so it is
                                    // created only after the point shapefile has been saved.
                                    ToSHP_Coverages(PtsCov, LWidth, shpTarefa.DataTable, fileName, "COVERAGES");
                                }
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(I18n.TXT("@CNH_Leitura_stauts_TXT3") + ":" +
                                    "\n\n" + fileName + "\n\n" + ex.Message, I18n.TXT("@CNH_Leitura_Erro"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            }

                            // Releasing the set before the explicit collection below keeps memory
                            // use bounded across many tasks.
                            shpTarefa = null;
                        }

                        #endregion                    

                        // Each processed task advances geral by one.
                        geral.SetProgressNoAnimation(geral.Value + 1);
                        // A collection is forced after every task because each task builds large
                        // per-sample lists.
                        GC.Collect();
                    }
                }
                #endregion
                #endregion

                // Controls are re-enabled before any final message so the form is usable once the
                // message box closes.
                StatusControles(true);
                GC.Collect();

                // The card emptiness and selection checks run after processing. With nothing
                // selected the loops above did nothing, so the run reaches these messages without
                // writing files.
                if (m_Farms.Count == 0 & m_TaskColl.Count == 0)
                {
                    MessageBox.Show(I18n.TXT("@CNH_Leitura_Erro1"));
                    return;
                }
                else
                {
                    // No checked leaf in either tree: only a warning, and retorno.txt and _cancel
                    // stay unchanged.
                    if (LStreeLinesSelecionadas.Count == 0 & LStreeTasksSelecionadas.Count == 0)
                    {
                        MessageBox.Show(I18n.TXT("@CNH_Leitura_Erro2"), I18n.TXT("@CNH_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }

                    // "1" in retorno.txt marks a completed export; LEITURA_FormClosing writes "0"
                    // instead when _cancel stays true.
                    using (StreamWriter sw = new StreamWriter(Utils._DadosPath + "\\retorno.txt", false))
                    {
                        sw.Write("1");
                    }

                    // Cleared before Utils.Exit so the closing handler neither overwrites
                    // retorno.txt nor deletes the shape logs.
                    _cancel = false;

                    // Full import exits the application. Convert-only resets the bars, deletes
                    // Utils._arqGra and asks whether to open the output folder.
                    if (!_soConverte)
                    {
                        Utils.Exit();
                    }
                    else
                    {
                        barraP.Value = 0;
                        geral.Value = 0;
                        // File.Delete does not throw when the file is missing, so repeated
                        // conversions do not fail here.
                        File.Delete(Utils._arqGra);
                        DialogResult result1 = MessageBox.Show(I18n.TXT("@Adapt_lbStatus_Convertidos"), this.Text,
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                        if (result1 == DialogResult.Yes)
                        {
                            // Starting a process with a folder path opens that folder in the
                            // Windows shell.
                            Process.Start(Utils._DadosPath);
                        }
                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Errors from anywhere in the export, including the license check, re-enable the
                // controls and are shown as a message; files already saved stay on disk.
                StatusControles(true);
                MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// One chained line of work points. PRODUTO carries the task text, which ToSHP_Linhas uses
        /// in the file name.
        /// </summary>
        private class LINHAS
        {
            public List<Point> PONTOS;

            public String PRODUTO;
            public String NOME;

            public LINHAS(List<Point> pts, String prod)
            {
                PONTOS = pts;
                PRODUTO = prod;
            }

            public LINHAS(List<Point> pts, String prod, String nome)
            {
                PONTOS = pts;
                PRODUTO = prod;
                NOME = nome;
            }
        }

        /// <summary>
        /// Writes all given lines into one shapefile, as LineStrings when tipo is Line and as
        /// Polygons otherwise. Lines with fewer than two distinct consecutive points are skipped,
        /// and a save failure is ignored without a message.
        /// </summary>
        private void ToSHP_Linhas(List<LINHAS> linhas, String CLIENTE, String FAZENDA, String TALHAO, String sufixo, FeatureType tipo)
        {
            var LinhasShp = new FeatureSet(tipo);
            LinhasShp.CoordinateType = CoordinateType.Regular;
            LinhasShp.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

            if (linhas[0].NOME != null)
            {
                //definir colunas do datatable do SHP            
                LinhasShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_CLIENTE"), typeof(string)));
                LinhasShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_FAZENDA"), typeof(string)));
                LinhasShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_TALHAO"), typeof(string)));
                LinhasShp.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_NOME"), typeof(string)));
            }

            // Only the first line's product names the file; its text gets the same "-", ":" and
            // "/" replacements as task names. The null-conditional call leaves only "_" when
            // PRODUTO is null.
            String fileName = linhas[0].PRODUTO?.Replace("-", "_").Replace(":", "-").Replace("/", "-") + "_";
            fileName = fileName + "[" + TALHAO + "]-" + "[" + FAZENDA + "]" + "-" + "[" + CLIENTE + "]";
            fileName += "_" + nomeDir + "_CNH";

            fileName = fileName + " - " + sufixo;
            fileName = fileName.Replace("/", "-").Replace(".", _charReplace);
            fileName = Teltano.IO.IO.RemoveInvalidFilenameChars(fileName);
            fileName += ".shp";
            fileName = Path.Combine(Utils._DadosPath, fileName);

            foreach (var line in linhas)
            {
                //cria uma nova CoordinateList
                CoordinateList cListCoords = new CoordinateList();

                // Lines with fewer than two points, including the empty or single-point lists
                // closed at gaps, produce no feature.
                if (line.PONTOS.Count >= 2)
                {
                    //pra cada vértice                                                               
                    foreach (var pt in line.PONTOS)
                    {
                        // The second argument false makes the list drop a coordinate equal to the
                        // previous one, so stationary repeats collapse; Z is set to 0.
                        cListCoords.Add(new Coordinate(pt.X, pt.Y, 0), false);
                    }

                    // Checked again after duplicate removal: two identical points leave a single
                    // coordinate and no feature.
                    if (cListCoords.Count >= 2)
                    {
                        IFeature f = null;

                        // tipo chooses the geometry; Importa passes Line.
                        if (tipo == FeatureType.Line)
                        {
                            //cria uma nova Poly usando a CoordinateList criada para armazenar as coordenadas do SpatialPolygon
                            f = LinhasShp.AddFeature(new LineString(cListCoords));
                        }
                        else
                        {
                            //cria uma nova Poly usando a CoordinateList criada para armazenar as coordenadas do SpatialPolygon
                            f = LinhasShp.AddFeature(new Polygon(cListCoords));
                        }

                        if (linhas[0].NOME != null)
                        {
                            //atualiza a linha dentro do DataTable                                                                      
                            f.DataRow[I18n.TXT("@Adapt_CLIENTE")] = CLIENTE;
                            f.DataRow[I18n.TXT("@Adapt_FAZENDA")] = FAZENDA;
                            f.DataRow[I18n.TXT("@Adapt_TALHAO")] = TALHAO;
                            f.DataRow[I18n.TXT("@Adapt_NOME")] = line.NOME;
                        }
                    }
                }
            }

            //tenta gravar o shp ou avisa em caso de erro
            try
            {
                // The file is written even when no line qualified, and a failed save is ignored;
                // on success the path is recorded in the shape log.
                LinhasShp.SaveAs(fileName, true);
                Utils.GravaNomeSHP(fileName);
            }
            catch (Exception ex)
            {
                ex.ToString();
            }

            LinhasShp = null;
        }


        /// <summary>
        /// Builds a polygon shapefile of coverage strips from the kept points and their widths. The
        /// polygons come from PointExtension.ToCoverage, and the file takes the point shapefile's
        /// attribute table and a name derived from the point file name.
        /// </summary>
        private void ToSHP_Coverages(List<Point> PtsCov, List<double> LWidth, System.Data.DataTable dataTable_Pts, String fileNamePts, String sufixo)
        {
            //cria novo nome
            String NomeCov = fileNamePts.Replace(I18n.TXT("@Adapt_suf_PONTOS"), sufixo);

            //Barra de progresso
            barraP.Minimum = 0;
            // One step per list returned by ToCoverage, with the point count as maximum.
            barraP.Maximum = PtsCov.Count;
            barraP.Value = 0;
            barraP.Step = 1;

            //cria featureset do shp Tarefas
            var CovShp = new FeatureSet(FeatureType.Polygon);
            CovShp.CoordinateType = CoordinateType.Regular;
            CovShp.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

            // Shows only the file name part of the coverage path.
            label1.Text = I18n.TXT("@Adapt_GRAVANDO") + ":" + "\n" + new FileInfo(NomeCov).Name;

            // With fewer than two points no polygon is built and the file is saved with the point
            // table only.
            if (PtsCov.Count >= 2)
            {
                // Mean width of all kept samples, passed to ToCoverage alongside the per-point
                // widths.
                double Media = LWidth.Sum() / LWidth.Count;

                var linhasCov = new List<List<Point>>();
                // Above 50% the mean is used as is. At 50% or below, with fewer points, the mean
                // is raised by a third: a mean of 12 becomes 12 + 4 = 16.
                if (_percent > 50)
                {
                    linhasCov = PointExtension.ToCoverage(PtsCov, LWidth, Media);
                }
                else
                {
                    // The widened value compensates for the larger gaps between thinned points.
                    linhasCov = PointExtension.ToCoverage(PtsCov, LWidth, Media + (Media / 3));
                }

                foreach (var linha in linhasCov)
                {
                    //cria uma nova CoordinateList
                    CoordinateList cListCovs = new CoordinateList();

                    //pra cada vértice                                                               
                    foreach (var pt in linha)
                    {
                        cListCovs.Add(new Coordinate(pt.X, pt.Y, 0), false);
                    }

                    // Lists with fewer than two distinct consecutive coordinates are skipped.
                    if (cListCovs.Count >= 2)
                    {
                        //cria uma nova Poly usando a CoordinateList criada para armazenar as coordenadas do SpatialPolygon
                        CovShp.AddFeature(new Polygon(cListCovs));
                    }

                    // Advances once per list from ToCoverage, added or not.
                    barraP.SetProgressNoAnimation(barraP.Value + 1);
                }
            }

            //Grava shp Cobertura
            CovShp.DataTable = dataTable_Pts;

            try
            {
                // The DataTable is the one from the point shapefile, so its rows describe points
                // rather than the coverage polygons. A failed save is ignored, and the path is
                // recorded only on success.
                CovShp.SaveAs(NomeCov, true);
                Utils.GravaNomeSHP(NomeCov);
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
        }

        /// <summary>
        /// Asks for a .vy1 file, creates the card object with the license key and opens the folder
        /// that holds the file. It returns false on cancel or when no card object was created; the
        /// card folder's name is stored in nomeDir for file naming.
        /// </summary>
        private bool InstanciaCartao()
        {
            OpenFileDialog oDlgVY1 = new OpenFileDialog();

            // Only .vy1 files are offered; the file itself is used only to find its folder.
            oDlgVY1.Filter = I18n.TXT("@CNH_Leitura_Browse1") + " |*.vy1";
            oDlgVY1.Title = I18n.TXT("@CNH_Leitura_Browse2");

            // Cancelling keeps the previous card and trees unchanged, since btnVY1_Click clears
            // the trees only on true.
            if (oDlgVY1.ShowDialog() == DialogResult.Cancel)
            {
                return false;
            }

            // A failed creation leaves m_Card null, which the null-conditional call and the check
            // below handle.
            CNHV2ClassFactory.CreateInstanceLic(Utils._lic_key, out m_Card);

            String dir = Path.GetDirectoryName(oDlgVY1.FileName);
            // OpenCard gets the folder, not the file path.
            m_Card?.OpenCard(dir);


            if (m_Card == null)
            {
                return false;
            }

            // GetFileNameWithoutExtension on a folder path takes its last segment and drops text
            // after a final dot. For example, "D:\Cards\Farm1" gives "Farm1" and
            // "D:\Cards\Card.01" gives "Card".
            nomeDir = Path.GetFileNameWithoutExtension(dir);

            return true;
        }

        /// <summary>
        /// Walks the card once to build the selectable items. Boundaries, obstacles, guidance swath
        /// groups and multi-tracks go into LCFTG and treeLines; tasks with spatial data go into
        /// LCFTT and treeTasks. Both trees are nested client, farm, field and item. Nodes are only
        /// added, never cleared, so callers clear the trees before a second pass.
        /// </summary>
        private void AnalisaCartao()
        {
            this.Cursor = Cursors.WaitCursor;

            //add CNH Coll                
            ICNHV2FarmColl m_Farms = m_Card.FarmCollection;

            // With no farm collection treeLines stays empty and LCFTG keeps its previous list.
            if (m_Farms != null)
            {
                // A new list replaces the old one, so a new analysis drops earlier items; lsGrupos
                // holds the same objects for building the tree.
                LCFTG = new List<FieldTask>();

                var lsGrupos = new List<FieldTask>();

                foreach (ICNHV2Farm theFarm in m_Farms)
                {
                    var CLIENTE = theFarm.GrowerName.ToUTF8();
                    var FAZENDA = theFarm.Name.ToUTF8();

                    foreach (ICNHV2Field theField in theFarm.FieldCollection)
                    {
                        var TALHAO = theField.Name.ToUTF8();

                        //Boundaries
                        ICNHV2BoundaryPolygonColl boundaryPolygonCollection = theField.Boundary?.BoundaryPolygonCollection;

                        // Boundary is read through the null-conditional operator, so a field
                        // without a boundary yields no boundary or obstacle item here.
                        if (boundaryPolygonCollection != null && boundaryPolygonCollection.Count > 0)
                        {
                            foreach (ICNHV2BoundaryPolygon theBoundaryPolygon in boundaryPolygonCollection)
                            {
                                // At most one boundary item per client, farm and field is added,
                                // however many boundary polygons exist. Importa then exports all
                                // of them.
                                if (theBoundaryPolygon.SpatialPolygon.Type == CNHV2PolygonType.CNH_BOUNDARY_POLYGON)
                                {
                                    string TAREFA = " " + I18n.TXT("@BOUNDARIES");
                                    string TAREFAID = I18n.TXT("@BOUNDARIES");

                                    //adiciona boundaries aos itens da tree e coleção geral
                                    if (LCFTG.Where(x => x.cliente == CLIENTE &
                                                        x.fazenda == FAZENDA &
                                                        x.talhao == TALHAO &
                                                        x.tarefaID == I18n.TXT("@BOUNDARIES")
                                                        ).Count() == 0)
                                    {
                                        // tarefa carries a leading space while tarefaID has the
                                        // plain text; Importa filters on both values, so any
                                        // change must be made in both places.
                                        FieldTask newO = new FieldTask(CLIENTE, FAZENDA, TALHAO, TAREFA, TAREFAID);
                                        lsGrupos.Add(newO);
                                        LCFTG.Add(newO);
                                    }
                                }
                                else if (theBoundaryPolygon.SpatialPolygon.Type == CNHV2PolygonType.CNH_OBSTACLE_POLYGON)
                                {
                                    string TAREFA = " " + I18n.TXT("@OBSTACLES");
                                    string TAREFAID = I18n.TXT("@OBSTACLES");

                                    //adiciona obstacles aos itens da tree e coleção geral
                                    if (LCFTG.Where(x => x.cliente == CLIENTE &
                                                        x.fazenda == FAZENDA &
                                                        x.talhao == TALHAO &
                                                        x.tarefaID == I18n.TXT("@OBSTACLES")
                                                        ).Count() == 0)
                                    {
                                        FieldTask newO = new FieldTask(CLIENTE, FAZENDA, TALHAO, TAREFA, TAREFAID);
                                        lsGrupos.Add(newO);
                                        LCFTG.Add(newO);
                                    }
                                }
                            }
                        }

                        //Guidances
                        ICNHV2GuidanceColl guidanceCollection = theField.GuidanceCollection;

                        // Each distinct SwathGroup yields one item, named after the first guidance
                        // seen with it. The duplicate test checks only tarefaID, so the same group
                        // in another field adds no second item.
                        for (int IDGuidance = 0; IDGuidance < guidanceCollection.Count; IDGuidance++)
                        {
                            //pular multi-track duplicado; alguns cartões retornam a multitrack duas vezes, a segunda com o bounding box,que é duplicado pela segunda linha! 
                            if (IDGuidance == 0 & guidanceCollection.Count > 1)
                            {
                                // Same duplicate-multi-track skip as in Importa, so the lines
                                // listed here match the lines exported there.
                                if (guidanceCollection[0].SUID == guidanceCollection[1].SUID)
                                {
                                    continue;
                                }
                            }

                            ICNHV2Guidance theGuidance;
                            theGuidance = guidanceCollection[IDGuidance];

                            String theName;
                            theName = theGuidance.Name.ToUTF8();

                            // The swath group is the item's identifier; Importa matches guidances
                            // by it alone.
                            string LinhaID = theGuidance.SwathGroup;

                            //adiciona item a coleção geral
                            if (LCFTG.Where(x => x.tarefaID == LinhaID).Count() == 0)
                            {
                                // The tree leaf shows the guidance name, and TalhoesFiltrados
                                // later finds this item by that name together with client, farm
                                // and field.
                                FieldTask newO = new FieldTask(CLIENTE, FAZENDA, TALHAO, theName, LinhaID);
                                lsGrupos.Add(newO);
                                LCFTG.Add(newO);
                            }
                        }

                        //Multi-Tracks
                        ICNHV2ObstacleColl obsColl = theField.GetAdditionalInterface(CNHV2DAdditionalInterface.CNH_ADDITIONAL_INTERFACE_OBSTACLE_COLL);
                        if (obsColl != null && obsColl.Count > 0)
                        {
                            foreach (ICNHV2Obstacle obstacle in obsColl)
                            {
                                var theName = obstacle.Name.ToUTF8();

                                // Obstacles named "Multi" become one TRACKS item per field; every
                                // other name adds to the field's single OBSTACLES item, shared
                                // with boundary-collection obstacles.
                                if (theName == "Multi")
                                {
                                    string TAREFA = theName;
                                    string TAREFAID = I18n.TXT("@TRACKS");

                                    //adiciona tracks aos itens da tree e coleção geral
                                    if (LCFTG.Where(x => x.cliente == CLIENTE &
                                                        x.fazenda == FAZENDA &
                                                        x.talhao == TALHAO &
                                                        x.tarefaID == I18n.TXT("@TRACKS")
                                                        ).Count() == 0)
                                    {
                                        FieldTask newO = new FieldTask(CLIENTE, FAZENDA, TALHAO, TAREFA, TAREFAID);
                                        lsGrupos.Add(newO);
                                        LCFTG.Add(newO);
                                    }
                                }
                                else
                                {
                                    string TAREFA = " " + I18n.TXT("@OBSTACLES");
                                    string TAREFAID = I18n.TXT("@OBSTACLES");

                                    //adiciona obstacles aos itens da tree e coleção geral
                                    if (LCFTG.Where(x => x.cliente == CLIENTE &
                                                        x.fazenda == FAZENDA &
                                                        x.talhao == TALHAO &
                                                        x.tarefaID == I18n.TXT("@OBSTACLES")
                                                        ).Count() == 0)
                                    {
                                        FieldTask newO = new FieldTask(CLIENTE, FAZENDA, TALHAO, TAREFA, TAREFAID);
                                        lsGrupos.Add(newO);
                                        LCFTG.Add(newO);
                                    }
                                }
                            }
                        }
                    }

                }

                //agrupa a lista de todos os itens válidos pra TreeLines

                var FarmGroup = from p in lsGrupos group p by p.cliente into g orderby g.Key select g;

                // Groups are ordered by key at each level, so clients, farms, fields and item
                // names appear sorted; equal names at the same level merge into one node.
                foreach (var Farm in FarmGroup.ToList())
                {
                    //cria o nó do cliente
                    TreeNode nodeClie = treeLines.Nodes.Add(Farm.Key);

                    var FieldGroup = from p in Farm group p by p.fazenda into g orderby g.Key select g;

                    //varre as fazendas e adiciona como subnós do cliente
                    foreach (var Field in FieldGroup.ToList())
                    {
                        //cria o nó da fazenda
                        TreeNode nodefarm = nodeClie.Nodes.Add(Field.Key);

                        var DeliverGroup = from p in Field group p by p.talhao into g orderby g.Key select g;

                        //varre os talhões e adiciona como subnós da fazenda
                        foreach (var Deliver in DeliverGroup.ToList())
                        {
                            //cria o nó do talhão
                            TreeNode nodedeliver = nodefarm.Nodes.Add(Deliver.Key);

                            var TaskGroup = from p in Deliver group p by p.tarefa into g orderby g.Key select g;

                            //varre as tarefas e adiciona como subnós das talhões
                            foreach (var Task in TaskGroup.ToList())
                            {
                                // Only the item text reaches the tree. Two items with the same
                                // text in one field share a leaf, and TalhoesFiltrados returns the
                                // first.
                                nodedeliver.Nodes.Add(Task.Key);
                            }
                        }
                    }
                }

            }

            // Tasks are read even when the farm collection was null.
            ICNHV2TaskColl m_TaskColl = m_Card.TaskCollection;

            if (m_TaskColl != null)
            {
                LCFTT = new List<FieldTask>();

                var lsTreeViewTasks = new List<FieldTask>();
                //varre todos os itens do cartão e grava nos groups
                foreach (ICNHV2Task theTask in m_TaskColl)
                {
                    // Tasks without spatial data are never listed and cannot be exported.
                    if (theTask.HasSpatialData)
                    {
                        string CLIENTE = "Não Informado";
                        string FAZENDA = "Não Informado";
                        string TALHAO = "Não Informado";

                        // A task whose field or farm cannot be read throws here and is skipped
                        // entirely, so the "Não Informado" defaults are never shown.
                        try
                        {
                            var opname = theTask.OperationName;
                            CLIENTE = theTask.Field.Farm.GrowerName.ToUTF8();
                            FAZENDA = theTask.Field.Farm.Name.ToUTF8();
                            TALHAO = theTask.Field.Name.ToUTF8();
                        }
                        catch
                        {
                            // Skipped tasks are absent from both LCFTT and the tree.
                            continue;
                        }

                        // The leaf text combines operation name and task name in brackets;
                        // TalhoesFiltrados matches on this exact text.
                        string TAREFA = (theTask.OperationName + " [" + theTask.Name + "]").ToUTF8();
                        // The SUID is kept as tarefaID so Importa can look the task up again with
                        // IsTaskInColl.
                        string TAREFAID = theTask.SUID;

                        //adiciona a tarefa ao grupo
                        FieldTask newO = new FieldTask(CLIENTE, FAZENDA, TALHAO, TAREFA, TAREFAID);
                        lsTreeViewTasks.Add(newO);
                        LCFTT.Add(newO);
                    }
                }

                //agrupa a lista de todos os itens válidos pra TreeTasks
                var lsGrupos = from p in lsTreeViewTasks group p by p.cliente into g orderby g.Key select g;

                foreach (var Farm in lsGrupos.ToList())
                {
                    //cria o nó do cliente
                    TreeNode nodeClie = treeTasks.Nodes.Add(Farm.Key);

                    var FieldGroup = from p in Farm group p by p.fazenda into g orderby g.Key select g;

                    //varre as fazendas e adiciona como subnós do cliente
                    foreach (var Field in FieldGroup.ToList())
                    {
                        //cria o nó da fazenda
                        TreeNode nodefarm = nodeClie.Nodes.Add(Field.Key);

                        var DeliverGroup = from p in Field group p by p.talhao into g orderby g.Key select g;

                        //varre os talhões e adiciona como subnós da fazenda
                        foreach (var Deliver in DeliverGroup.ToList())
                        {
                            //cria o nó do talhão
                            TreeNode nodedeliver = nodefarm.Nodes.Add(Deliver.Key);

                            // Task leaves are sorted in descending order of their text, unlike the
                            // ascending order of the other levels.
                            var TaskGroup = from p in Deliver orderby p.tarefa descending group p by p.tarefa into g select g;

                            //varre as tarefas e adiciona como subnós das talhões
                            foreach (var Task in TaskGroup.ToList())
                            {
                                nodedeliver.Nodes.Add(Task.Key);
                            }


                        }
                    }
                }

            }

            // Restores the cursor set at the start; an exception above would leave the wait
            // cursor.
            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// Turns the checked leaves of a tree into the matching FieldTask records. The tree is
        /// assumed to be exactly four levels deep, as built by AnalisaCartao; nodes checked at
        /// higher levels count only through their leaves.
        /// </summary>
        private List<FieldTask> TalhoesFiltrados(TreeView tree)
        {
            List<FieldTask> result2 = new List<FieldTask>();

            // The tree is identified by its Name, so renaming the control in the designer would
            // send treeLines to the task list.
            if (tree.Name == "treeLines")
            {
                result2 = LCFTG;
            }
            else
            {
                result2 = LCFTT;
            }

            List<FieldTask> Temp = new List<FieldTask>();

            int itChk = -1;
            // Only nodes at depth four are read; nodes with fewer levels contribute nothing.
            foreach (TreeNode node0 in tree.Nodes) //Client
            {
                foreach (TreeNode node1 in node0.Nodes) //Farm
                {
                    foreach (TreeNode node2 in node1.Nodes) //Field
                    {
                        foreach (TreeNode node3 in node2.Nodes) //Task
                        {
                            itChk++;
                            // A leaf is matched by the texts of itself and its three ancestors.
                            if (node3.Checked)
                            {
                                // Only the first match is taken, so items sharing all four texts
                                // export once. With no match, indexing throws, and Importa's outer
                                // catch reports it.
                                FieldTask aux = result2.Where(x => x.cliente == node0.Text &
                                                             x.fazenda == node1.Text &
                                                             x.talhao == node2.Text &
                                                             x.tarefa == node3.Text
                                                             ).ToList()[0];
                                // Leaves are visited in tree order, which is the order Importa
                                // processes tasks in.
                                Temp.Add(aux);
                            }
                        }
                    }
                }
            }

            return Temp;
        }
        /// <summary>
        /// Checks every node and, through CheckChildren, all descendants. The changes are not made
        /// by the mouse, so tree_AfterCheck ignores them.
        /// </summary>
        public void CheckAllNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                node.Checked = true;
                CheckChildren(node, true);
            }
        }

        /// <summary>
        /// Mirror of CheckAllNodes that clears every node in the collection and below.
        /// </summary>
        public void UncheckAllNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                node.Checked = false;
                CheckChildren(node, false);
            }
        }

        /// <summary>
        /// Recurses first and sets the node afterwards, so the deepest nodes change first; leaves
        /// end with the given state.
        /// </summary>
        private void CheckChildren(TreeNode rootNode, bool isChecked)
        {
            foreach (TreeNode node in rootNode.Nodes)
            {
                CheckChildren(node, isChecked);
                node.Checked = isChecked;
            }
        }

        /// <summary>
        /// Spreads a mouse click down the branch of the clicked node, but only through expanded
        /// nodes: a collapsed child is neither changed nor passed through. Leaves (level 3) spread
        /// nothing.
        /// </summary>
        private void tree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            // The Checked assignments below raise AfterCheck again with a non-mouse action; this
            // return stops those from cascading once more.
            if (e.Action != TreeViewAction.ByMouse)
                return;

            switch (e.Node.Level)
            {
                // A client node sets expanded farms, their expanded fields and all leaves of those
                // fields.
                case 0:
                    {
                        // A collapsed client changes only its own check box, and no leaf is
                        // selected.
                        if (e.Node.IsExpanded)
                        {
                            foreach (TreeNode node in e.Node.Nodes)
                            {
                                if (node.IsExpanded)
                                {
                                    node.Checked = e.Node.Checked;

                                    foreach (TreeNode node2 in node.Nodes)
                                    {
                                        if (node2.IsExpanded)
                                        {
                                            node2.Checked = e.Node.Checked;

                                            foreach (TreeNode node3 in node2.Nodes)
                                            {
                                                node3.Checked = e.Node.Checked;
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        break;
                    }
                // A farm node sets its expanded fields and all their leaves.
                case 1:
                    {
                        if (e.Node.IsExpanded)
                        {
                            foreach (TreeNode node in e.Node.Nodes)
                            {
                                if (node.IsExpanded)
                                {
                                    node.Checked = e.Node.Checked;

                                    foreach (TreeNode node3 in node.Nodes)
                                    {
                                        node3.Checked = e.Node.Checked;
                                    }
                                }
                            }
                        }
                        break;
                    }
                // A field node sets its leaves directly when it is expanded.
                case 2:
                    {
                        if (e.Node.IsExpanded)
                        {
                            foreach (TreeNode node in e.Node.Nodes)
                            {
                                //Subnodes
                                node.Checked = e.Node.Checked;
                            }
                        }

                        break;
                    }
            }
        }

        /// <summary>
        /// Selects or clears every task leaf at once; the individual node changes do not go through
        /// tree_AfterCheck.
        /// </summary>
        private void chkAllTasks_CheckedChanged(object sender, EventArgs e)
        {
            if (chkAllTasks.Checked)
            {
                CheckAllNodes(treeTasks.Nodes);
            }
            else
            {
                UncheckAllNodes(treeTasks.Nodes);
            }
        }

        /// <summary>
        /// Same as chkAllTasks_CheckedChanged for the lines tree.
        /// </summary>
        private void chkAllLines_CheckedChanged(object sender, EventArgs e)
        {
            if (chkAllLines.Checked)
            {
                CheckAllNodes(treeLines.Nodes);
            }
            else
            {
                UncheckAllNodes(treeLines.Nodes);
            }
        }

        /// <summary>
        /// Enables or disables the form's direct child controls, skipping TreeViews so checked
        /// items stay visible during an export. Controls inside the group boxes follow their
        /// group's Enabled state.
        /// </summary>
        private void StatusControles(bool status)
        {
            foreach (Control c in this.Controls)
            {
                c.GetType();

                // The type test is exact, so a TreeView subclass would be disabled too.
                if (c.GetType() != typeof(TreeView))
                {
                    c.Enabled = status;
                }
            }
        }

        /// <summary>
        /// Clears the two status labels when the form first shows; Update repaints them at once.
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {
            label1.Text = "";
            label1.Update();
            label2.Text = "";
            label2.Update();
        }

        /// <summary>
        /// Sets _cancel so that the closing handler records "0" in retorno.txt and clears the shape
        /// logs.
        /// </summary>
        private void btnCloseL_Click(object sender, EventArgs e)
        {
            _cancel = true;
            Utils.Exit();
        }

        /// <summary>
        /// A close while _cancel is true (at start, after the close button, or before any completed
        /// export) deletes the shape logs and writes "0" to retorno.txt, replacing any earlier
        /// content.
        /// </summary>
        private void LEITURA_FormClosing(object sender, FormClosingEventArgs e)
        {
            // After a completed export _cancel is false, so the "1" written by Importa is kept.
            if (_cancel == true)
            {
                Utils.ApagaLogShapes();

                using (StreamWriter sw = new StreamWriter(Utils._DadosPath + "\\retorno.txt", false))
                {
                    sw.Write("0");
                }
            }
        }

        /// <summary>
        /// Opens a new card and, on success, clears both trees so AnalisaCartao starts from empty
        /// nodes.
        /// </summary>
        private void btnVY1_Click(object sender, EventArgs e)
        {
            var res = InstanciaCartao();

            if (res)
            {
                // The trees are cleared only after a card has opened; on cancel the previous
                // card's items stay.
                treeLines.Nodes.Clear();
                treeTasks.Nodes.Clear();
                // Analysis is enabled only for a newly opened card.
                btnAnalisar.Enabled = true;
            }
        }

        /// <summary>
        /// Runs AnalisaCartao and enables the select-all boxes and export buttons for whichever
        /// trees received nodes. If neither did, it shows a message.
        /// </summary>
        private void btnAnalisar_Click(object sender, EventArgs e)
        {
            // Disabled first because AnalisaCartao adds nodes without clearing, so a second
            // analysis of the same card would duplicate them; btnVY1_Click enables it again.
            btnAnalisar.Enabled = false;

            AnalisaCartao();

            bool result = false;

            // GetNodeCount(false) counts root (client) nodes only. ExpandAll shows every level, so
            // clicks in tree_AfterCheck can cascade.
            if (treeLines.GetNodeCount(false) > 0)
            {
                treeLines.ExpandAll();
                treeLines.Nodes[0].EnsureVisible();
                chkAllLines.Enabled = true;
                result = true;
            }

            if (treeTasks.GetNodeCount(false) > 0)
            {
                treeTasks.ExpandAll();
                treeTasks.Nodes[0].EnsureVisible();
                chkAllTasks.Enabled = true;
                result = true;
            }

            // Export is possible when at least one tree has a client node.
            if (treeLines.GetNodeCount(false) > 0 | treeTasks.GetNodeCount(false) > 0)
            {
                btnImport.Enabled = true;
                btnConvert.Enabled = true;
                result = true;
            }

            // Neither tree got any node, so the card has nothing to export.
            if (!result)
            {
                MessageBox.Show(I18n.TXT("@CONVERTER_MSG_CVT2"));
            }

        }

        /// <summary>
        /// Shows the compatibility information from Utils.
        /// </summary>
        private void btnDisplays_L_Click(object sender, EventArgs e)
        {
            Utils.Compativeis();
        }
        private void ckbLinesSHP_CheckedChanged(object sender, EventArgs e)
        {
            txtDistLiga.Enabled = ckbLinesSHP.Checked;
        }

        private void txtDistLiga_TextChanged(object sender, EventArgs e)
        {
            bool b = Regex.IsMatch(txtDistLiga.Text, "  ^ [0-9]");
            if (b)
            {
                txtDistLiga.Text = "";
            }
        }
        private void txtDistLiga_KeyPress(object sender, KeyPressEventArgs e)
        {
            bool b = char.IsControl(e.KeyChar);
            if (!(b))
            {
                b = (char.IsDigit(e.KeyChar));
                if (!b)
                {
                    b = (e.KeyChar == '.');
                    if (!b)
                        e.Handled = true;
                }
            }
        }
        private void txtDistLiga_Leave(object sender, EventArgs e)
        {
            Double.TryParse(txtDistLiga.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out _distLiga);
        }

        /// <summary>
        /// Maps the track bar position (0 to 9) to the share of samples kept. Position 0 gives
        /// 100%, position 3 gives 70% and position 9 gives 10%.
        /// </summary>
        private void trackBar_ValueChanged(object sender, EventArgs e)
        {
            int i = trackBar.Value;
            // For example, position 5 gives (10 - 5) × 10 = 50.
            _percent = (10 - i) * 10;
            // The cast forces floating-point division: 50% gives a factor of 2, and 70% gives
            // about 1.4286.
            _fator = 100 / (double)_percent;
        }
    }
}
