/*
 * Runs a WinForms import window where the user picks a brand (a source format) from one tree, then
 * a folder, file or cloud organisation, and sees the contents that source offers in a second tree.
 * Picking a node in treeBrands sets _selectedBrand. LiberaControles then enables the option
 * controls that suit that brand, and PopulateContents scans _mappedFolder by the same brand. Most
 * brands list shapefiles. Task-data folders, .cn1 files, .2020 files, zip archives and JD-style
 * data folders go through their own populate helpers. The RALLARIA path keeps its Models.ADAPT
 * instance in _impInstance, so tree_BeforeExpand can fill field nodes only when the user opens
 * them.
 */
using AGK_Translation_Loader;
using Teltano.WELVEDEX;
using Teltano.ISOXML;
using Teltano.JD;
using Teltano.IO;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Teltano.PRIVEREX;
using Teltano.CNH;
using Teltano.BRIMETO;
using Teltano.Shapefile;
using Teltano.Selvatro.TMS;
using Path = System.IO.Path;
using AG_External;

namespace GarraTix {
    public partial class IMPORT : Form {

        internal Double _fator;

        /// <summary>
        /// Created with the form, so callers reading the import result after the dialog closes get
        /// an object even if nothing was imported.
        /// </summary>
        public IMPORT_RET _importRet = new IMPORT_RET();
        private string _selectedFolder = "";
        /// <summary>
        /// Folder that PopulateContents scans when the brand changes. It starts empty, so choosing
        /// a brand before any folder hits the empty-path cases below.
        /// </summary>
        private string _mappedFolder = "";
        /// <summary>
        /// Set only by treeBrands_AfterSelect, from the chosen node's key. LiberaControles and
        /// PopulateContents both switch on it.
        /// </summary>
        private Brands.Name _selectedBrand;
        /// <summary>
        /// Holds the importer that filled the content tree. tree_BeforeExpand reads it to pick how
        /// to expand nodes. PopulateContents resets it to null before each scan.
        /// </summary>
        private Object _impInstance = null;
        private Boolean _convert2shp = false;
        private Boolean _convertSucess = false;
        private Boolean _anyEmpty = false;
        /// <summary>
        /// 4326 is the EPSG code for WGS 84 latitude/longitude. EPSG_PROJ is replaced by the
        /// constructor's EPSG argument and passed to the ADAPT importer.
        /// </summary>
        private int EPSG_ORI = 4326;
        private int EPSG_PROJ = 4326;
        private string secret;
        /// <summary>
        /// Drive letter handed to Subst.UnmapDrive in the constructor.
        /// </summary>
        private char letra = 'a';
        private String _charTemp = "$$$";
        private Models.BRIMETO_AG _brimetoAg;
        private Boolean _haveReadContents;
        /// <summary>
        /// Set to -2 again on every brand change, so an organisation choice made for one brand is
        /// not carried over to the next.
        /// </summary>
        private int _currentOrgSelected = -2;
        /// <summary>
        /// True only for the length of one LiberaControles call made from treeBrands_AfterSelect,
        /// so the SELVATRO_TAP dialog opens on a user's pick and not on the other calls that
        /// re-apply control states.
        /// </summary>
        private Boolean _showTapDialog = false;

        private IContainer components;
        private StatusStrip statusStrip;
        private ToolStripStatusLabel lbStatus;
        private ToolStripProgressBar pbrImport;
        private TreeView treeBrands;
        private ImageList imageListBrands;
        private Button btnOK;
        private Button btnCancel;
        private Button btnFolder;
        private TextBox txtFolder;
        private ComboBox cbCoords;
        private Button btnExpand;
        private SplitContainer splitContainer1;
        private TreeView tree;
        private GroupBox gbGeneric;
        private CheckBox ckbWorkStatus;
        private CheckBox ckbSubfolders;
        private GroupBox gbOrgs;
        private ComboBox cbxOrgs;
        private Button btnAuthOrgs;
        private CheckBox ckbLandmarks;
        private CheckBox ckbAtts;
        private GroupBox gbPercent;
        private Label txt100;
        private Label txt90;
        private Label txt80;
        private Label txt70;
        private Label txt60;
        private Label txt50;
        private Label txt40;
        private Label txt30;
        private Label txt20;
        private Label txt10;
        private TrackBar trackBar;
        private Label lbSelect;
        private ComboBox cbSelect;
        private Button btnExpandFields;
        private ToolTip toolTip1;
        private GroupBox gbJD;
        private ComboBox cbPerfil;
        private CheckBox ckbPerfil;
        private ToolTip ttPerfil;
        private Button btnConvert;
        private CheckBox ckbGenerateSHP;
        private CheckBox ckbCvtInnerRingsRate;



        /// <summary>
        /// Sets up text, layout, brand list and licensing, in that order. The EPSG argument becomes
        /// the target projection for imports. The secret is handed to the license provider before
        /// the "INTERFACES" feature is validated.
        /// </summary>
        public IMPORT(string secret, int EPSG) {
            this.secret = secret;
            InitializeComponent();

            Utils.BasePathCheck();

            // Keeps the first two letters of the current language in lang before I18n.language is
            // cleared and I18n.Load runs. The switch at the end of the constructor uses lang to
            // pick the rate attribute names.
            if (I18n.language.Length > 1) lang = I18n.language.Substring(0, 2);
            I18n.language = "";
            I18n.Load();

            Text = "AgEngine - " + I18n.TXT("@GEI_IMP_title") + "  |  V: " + ProductVersion.ToString();

            btnCancel.Text = I18n.TXT("@BT_SAIR");
            btnOK.Text = I18n.TXT("@BT_IMPORTAR");
            btnConvert.Text = I18n.TXT("@CONVERTER_VISUAL_gbConvert") + " SHP";
            lbStatus.Text = "";
            toolTip1.SetToolTip(btnExpandFields, I18n.TXT("@Adapt_btnExpandFields"));

            // Two pixels taller than the brand icons, so each row holds its image with a little
            // spacing.
            treeBrands.ItemHeight = imageListBrands.ImageSize.Height + 2;

            gbGeneric.Text = I18n.TXT("@GEI_gbGeneric");
            ckbWorkStatus.Text = I18n.TXT("@Adapt_ckbWorkStatus");
            ckbSubfolders.Text = I18n.TXT("@SEL_chkSubpastas");
            gbPercent.Text = I18n.TXT("@Adapt_gb2");
            ckbAtts.Text = I18n.TXT("@GEI_IMP_ckbAtts");
            ckbCvtInnerRingsRate.Text = I18n.TXT("@GEI_IMP_ckbCvtInnerRingsRate");
            ckbGenerateSHP.Text = I18n.TXT("@CONVERTER_VISUAL_gbConvert") + " SHP";
            ckbPerfil.Text = I18n.TXT("@JD_IMP_lbPerfil");
            ttPerfil.SetToolTip(this.ckbPerfil, I18n.TXT("@GEI_IMP_ttPerfil"));

            gbOrgs.Text = I18n.TXT("@OPC_gb1");
            ckbLandmarks.Text = I18n.TXT("@GEI_IMP_ckbLandmarks");

            // The window starts with the right-hand panel collapsed. ResizeForm(false) takes the
            // panel's 486 px off the designer width so the form fits the smaller layout. Panel2 is
            // fixed, so only Panel1 (at least 400 px) changes when the form is resized.
            btnExpand.Visible = true;
            FormBorderStyle = FormBorderStyle.Sizable;
            splitContainer1.FixedPanel = FixedPanel.Panel2;
            splitContainer1.IsSplitterFixed = true;
            splitContainer1.Panel1MinSize = 400;
            splitContainer1.Panel2MinSize = 296;
            splitContainer1.Panel2Collapsed = true;
            ResizeForm(false);

            lbSelect.Text = I18n.TXT("@AUTOSELECT") + ":";
            // Auto-select entries are added in a fixed order, so code that reads
            // cbSelect.SelectedIndex depends on this sequence.
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Boundary"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_AdaptiveCurve"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_AbLine"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_AbCurve"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Pivot"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Flags"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Planting"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Harvesting"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Fertilizing"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Tillage"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_DataCollection"));
            cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Unknown"));

            this.EPSG_PROJ = EPSG;

            // The brand tree must exist before LiberaControles runs. With no node selected yet,
            // that call disables the folder button and asks the user to pick a brand.
            PopolateBrands();
            PopulateCS();
            LiberaControles();

            // Clears the shared Brimeto Ag client, so a new window never reuses a connection set
            // up by an earlier instance.
            Models.BRIMETO_AG._apiClient = null;

            Teltano.Licensing.LicenseProvider.Initialize(secret, Path.Combine(Utils.basePath, "DLLs"));
            
            Licensing.ValidateFeature("INTERFACES");

            // Removes any drive substitution left on the letter in letra. The error is ignored,
            // for example when no drive is mapped there.
            try {
                Subst.UnmapDrive(letra);
            } catch { }
            SIGNAL_ATT = I18n.TXT("@SignalType");

            // For a language other than pt, en or es, neither rate attribute name is assigned
            // here.
            switch (lang) {
                case "pt":
                    RATEACTUAL_ATT = "vrTX_Aplicada";
                    RATETARGET_ATT = "vrTX_Alvo";
                    break;
                case "en":
                    RATEACTUAL_ATT = "vrRate_Actual";
                    RATETARGET_ATT = "vrRate_Target";
                    break;
                case "es":
                    RATEACTUAL_ATT = "vrTS_Aplicada";
                    RATETARGET_ATT = "vrTS_Ideal";
                    break;
            }

        }

        /// <summary>
        /// Widens or narrows the form by the side panel width and moves it by half that amount, so
        /// its centre stays in place. Example: width 800 at X=300 expanding gives width 1286 at
        /// X=57. Collapsing reverses that: width 1286 at X=57 gives 800 at X=300.
        /// </summary>
        private void ResizeForm(Boolean Expand) {
            var iFST = 486;
            Size aux = new Size(Width, Height);
            if (Expand) {
                aux.Width += iFST;
                Location = new Point(Location.X - iFST / 2, Location.Y);
            } else {
                aux.Width -= iFST;
                Location = new Point(Location.X + iFST / 2, Location.Y);
            }
            Size = aux;
        }

        /// <summary>
        /// The node key must match a member name of Brands.Name exactly, because
        /// treeBrands_AfterSelect parses it with Enum.Parse. A mismatch throws. The number is the
        /// image index in imageListBrands. Both Brimeto entries share image 17.
        /// </summary>
        private void PopolateBrands() {

            treeBrands.Nodes.Add("WELVEDEX", "WELVEDEX", 0);
            treeBrands.Nodes.Add("AGRES", "Agres", 21);
            treeBrands.Nodes.Add("CNH", "CNH Industrial", 1);
            treeBrands.Nodes.Add("DJI", "DJI", 20);
            treeBrands.Nodes.Add("VELBEVO", "Velbevo", 19);
            treeBrands.Nodes.Add("FJDYNAMICS", "FJDynamics", 23);
            treeBrands.Nodes.Add("HEXAGON", "Hexagon", 3);
            treeBrands.Nodes.Add("ISOXML", "Isoxml", 4);
            treeBrands.Nodes.Add("WELBEBEX", "Welbebex", 5);
            treeBrands.Nodes.Add("RALLARIA", "RallaRia", 6);
            treeBrands.Nodes.Add("PLA", "PLA", 9);
            treeBrands.Nodes.Add("PRECISION_PLANTING", "Precision Planting", 10);
            treeBrands.Nodes.Add("RAVEN", "Raven", 11);
            // Only the key "SHP" has to match the enum. The visible text is localised and can
            // change freely.
            treeBrands.Nodes.Add("SHP", "Shapefile (" + I18n.TXT("@Generic") + ")", 12);
            treeBrands.Nodes.Add("SOLINFTEC", "Solinftec", 13);
            treeBrands.Nodes.Add("PRIVEREX", "Priverex", 14);
            treeBrands.Nodes.Add("SELVATRO", "Selvatro", 16);
            treeBrands.Nodes.Add("SELVATRO_TAP", "Selvatro (TAP)", 15);
            treeBrands.Nodes.Add("BRIMETO", "Brimeto", 17);
            treeBrands.Nodes.Add("BRIMETO_AG", "Brimeto (TAS)", 17);
            treeBrands.Nodes.Add("VERION", "Verion", 22);
            
        }

        /// <summary>
        /// Caches the result of the automatic coordinate-system check in the static fields
        /// _CS_ALLOWED and _CS_CHECKED, so AGE_CSYS_AUTO runs at most once per process. On the
        /// first allowed call it returns (true, AE_EPSG_CODE as int). Later calls return (true,
        /// EPSG_IN) unchanged. If the first check fails, every call returns (false, EPSG_IN)
        /// without checking again. Example: the first call with EPSG_IN 4326 when the check passes
        /// with code 31983 returns (true, 31983). A second call with 4326 returns (true, 4326).
        /// </summary>
        internal static (bool, int) CS_CHECK(double lat, double lon, int EPSG_IN) {
            if (_CS_ALLOWED) return (true, EPSG_IN);
            bool allowed = false;
            int epsg = EPSG_IN;
            if (!_CS_CHECKED) {
                _CS_ALLOWED = AGE.AGENGINE.AGE_CSYS_AUTO(lat, lon);
                _CS_CHECKED = true;
                if (_CS_ALLOWED) {
                    allowed = true;
                    epsg = Convert.ToInt32(AGE.COORDINATES.AE_EPSG_CODE);
                }
            }
            return (allowed, epsg);
        }

        /// <summary>
        /// Resets the brand-dependent controls to a disabled baseline and then enables the ones the
        /// selected brand uses. It also writes a status prompt naming the folder or file kind to
        /// pick. It runs again after a panel toggle and when a scan finds nothing, so these states
        /// must be recomputed from _selectedBrand alone.
        /// </summary>
        void LiberaControles() {
            btnFolder.Enabled = true;
            cbCoords.Enabled = false;
            gbGeneric.Enabled = false;
            cbxOrgs.Enabled = false;
            ckbLandmarks.Enabled = false;
            ckbAtts.Enabled = false;
            gbJD.Enabled = false;

            // With no brand node selected, the folder button is also turned off and the status
            // asks for a brand.
            if (treeBrands.SelectedNode != null) {
                gbGeneric.Enabled = true;
                string msg = string.Empty;
                switch (_selectedBrand) {
                    case Brands.Name.WELVEDEX:
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = "\"Taskdata\" " + I18n.TXT("@Ou") + " " + I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.AGRES:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.CNH:
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = "\".cn1\" " + I18n.TXT("@Ou") + " \"Taskdata\"";
                        break;
                    case Brands.Name.DJI:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.VELBEVO:
                    // MASSEY and VALTRA share the VELBEVO settings, and PopulateContents handles
                    // them the same way.
                    case Brands.Name.MASSEY:
                    case Brands.Name.VALTRA:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".zip\"";
                        break;
                    case Brands.Name.FJDYNAMICS:
                        cbCoords.Enabled = true;
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;

                    case Brands.Name.HEXAGON:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.ISOXML:
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = "\"Taskdata\"";
                        break;
                    case Brands.Name.WELBEBEX:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.RALLARIA:
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        gbJD.Enabled = true;
                        msg = "\"GS3_2630\", \"JD-Data\", \"Gen4\", \"GS2_1800\", \"RCD\" " + I18n.TXT("@Ou") + " \"Command_Center\"";
                        break;
                    // For these cloud-based sources there is no local folder, so the folder button
                    // stays off. Brimeto Ag uses the organisation list instead.
                    case Brands.Name.JD_OPSCENTER:
                        btnFolder.Enabled = false;
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = false;
                        gbPercent.Enabled = false;
                        break;
                     case Brands.Name.PLA:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.PRECISION_PLANTING:
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = "\"SendTo2020\" " + I18n.TXT("@Ou") + " " + I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".2020\" " + I18n.TXT("@Ou") + " \".shp\"";
                        break;
                    case Brands.Name.RAVEN:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.SHP:
                        cbCoords.Enabled = true;
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.SOLINFTEC:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.PRIVEREX:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.SELVATRO:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \".shp\"";
                        break;
                    case Brands.Name.SELVATRO_TAP:
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = false;
                        gbPercent.Enabled = false;
                        msg = "";
                        // Choosing Selvatro TAP opens its own modal dialog right away, so this
                        // method blocks until that dialog closes.
                        if (_showTapDialog) {
                            _showTapDialog = false;
                            Teltano.Selvatro.TAP.IMPORT_EXPORT a = new Teltano.Selvatro.TAP.IMPORT_EXPORT();
                            a.ShowDialog();
                        }
                        break;
                    case Brands.Name.BRIMETO:
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = "\"AgGPS\" " + I18n.TXT("@Ou") + " " + "\"AgData\"";
                        break;
                    // gbGeneric was enabled above for every brand. It is turned off again here
                    // because this brand takes its data from the organisation list, not from a
                    // folder.
                    case Brands.Name.BRIMETO_AG:
                        gbGeneric.Enabled = false;
                        cbxOrgs.Enabled = true;
                        btnFolder.Enabled = false;
                        ckbLandmarks.Enabled = true;
                        break;
                    case Brands.Name.VERION:
                        cbCoords.Enabled = false;
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        ckbAtts.Enabled = true;
                        gbPercent.Enabled = true;
                        msg = I18n.TXT("@QueContenham") + " " + I18n.TXT("@Files") + " \"WorkReg.txt\"";
                        break;
                    default:
                        break;
                }
                // For brands that leave msg empty (JD_OPSCENTER, BRIMETO_AG, SELVATRO_TAP,
                // default), the status shows only the pick-folder prompt.
                lbStatus.Text = I18n.TXT("@PickFolder") + " " + msg;
            } else { 

                btnFolder.Enabled = false;
                lbStatus.Text = I18n.TXT("@GEI_lbStatus_SelFabricante");
            }
        }

        /// <summary>
        /// Fills the coordinate-system combo from the file at Utils._csFile, one entry per line. It
        /// preselects the entry for EPSG 4326. If the file is absent, the combo stays empty.
        /// </summary>
        private void PopulateCS() {
            string fileName = Utils._csFile;
            if (File.Exists(fileName.Replace('\\', Path.DirectorySeparatorChar))) {
                string[] csList = File.ReadAllLines(fileName);
                this.cbCoords.Items.AddRange(csList);
                // If no line starts with "4326;", FindIndex returns -1 and the combo is left with
                // no selection.
                this.cbCoords.SelectedIndex = this.FindLLIndex(csList.ToList<string>());
            }
        }

        /// <summary>
        /// Matches on the "4326;" prefix, so each line is expected to begin with its EPSG code and
        /// a semicolon. A line such as "43260;..." does not match.
        /// </summary>
        private int FindLLIndex(List<string> csList) {
            return csList.FindIndex((string x) => x.StartsWith("4326;"));
        }

        /// <summary>
        /// Rebuilds the content tree for the selected brand from selectedFolder. It clears the
        /// tree, resets _impInstance and disables Convert first, and enables Convert again only in
        /// the branches that support conversion. Some branches also switch the subfolder and
        /// work-status checkboxes, which overrides what LiberaControles set.
        /// </summary>
        private void PopulateContents(string selectedFolder) {

            this.Cursor = Cursors.WaitCursor;
            lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + "...";
            // Refresh forces the status text to draw now, because the scan below runs on the UI
            // thread and blocks repainting.
            statusStrip.Refresh();       
            btnConvert.Enabled = false;
            _impInstance = null;
            tree.Nodes.Clear();

            switch (_selectedBrand) {

                case Brands.Name.WELVEDEX:
                    // The test is a case-sensitive substring match on the whole path. A folder
                    // named "Taskdata" in other casing falls through to the shapefile listing.
                    if (selectedFolder.Contains("TASKDATA")) {
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        PopulateISOXML(selectedFolder);
                        btnConvert.Enabled = true;
                    } else {
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    }
                    break;
                case Brands.Name.AGRES:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.CNH:
                    if (selectedFolder.Contains("TASKDATA")) {
                        PopulateISOXML(selectedFolder);
                        btnConvert.Enabled = true;
                    } else if (selectedFolder.EndsWith(".cn1", StringComparison.InvariantCultureIgnoreCase)) {
                        PopulateCN1(selectedFolder);
                        btnConvert.Enabled = true;
                    }
                    break;
                case Brands.Name.DJI:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.VELBEVO:
                case Brands.Name.MASSEY:
                case Brands.Name.VALTRA:
                    if (selectedFolder.Contains("TASKDATA")) {
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        PopulateISOXML(selectedFolder);
                        btnConvert.Enabled = true;
                    } else {
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = false;
                        // Lists zip archives. Both checkboxes are disabled for this case.
                        PopulateVelbevoZip(selectedFolder, "*.zip");
                    }
                    break;
                case Brands.Name.FJDYNAMICS:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.HEXAGON:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.ISOXML:
                    PopulateISOXML(selectedFolder);
                    btnConvert.Enabled = true;
                    break;
                case Brands.Name.WELBEBEX:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.RALLARIA:
                    // A path ending in "Gen4" is listed by file name patterns for boundaries and
                    // flags. Any other path goes through the ADAPT plugin importer below.
                    if (selectedFolder.EndsWith("Gen4", StringComparison.InvariantCultureIgnoreCase)) {
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        PopulateFilesOnTreeView(selectedFolder, "*Boundary*|*Flag*", "*.gjson");
                        btnConvert.Enabled = true;
                    } else {
                        // The importer gets the target EPSG_PROJ. IsJDFolder decides if the folder
                        // can be read at all. If it can't, only the invalid-folder status is
                        // shown.
                        var imp = new Models.ADAPT(selectedFolder, EPSG_PROJ);
                        if (imp.IsJDFolder(selectedFolder)) {
                            imp.CarregaPlugins();
                            var aux = imp._tipoGS;
                            tree.Enabled = true;
                            // These three formats can hold several profiles. Other formats are
                            // read as a single stream at index 0.
                            if (aux == Models.ADAPT.PluginFormat.GS3_2630 || aux == Models.ADAPT.PluginFormat.GS2_1800 || aux == Models.ADAPT.PluginFormat.GS2_CommandCenter) {
                                cbPerfil.Enabled = ckbPerfil.Checked;
                                imp.LePerfis();
                                // The profile list is rebuilt only when filtering by profile is on
                                // and the current text is not one of the folder's profiles. A name
                                // typed earlier that still exists is kept.
                                if (ckbPerfil.Checked && !imp.lPerfis.Contains(this.cbPerfil.Text)) {
                                    this.cbPerfil.Items.Clear();
                                    this.cbPerfil.Text = "";

                                    for (int x = 0; x < imp.lPerfis.Count; x++) {
                                        this.cbPerfil.Items.Add(imp.lPerfis[x]);
                                    }
                                    if (imp.lPerfis.Count==1) {
                                        this.cbPerfil.SelectedIndex = 0;
                                        break;
                                    }
                                }

                                if (ckbPerfil.Checked) {
                                    if (this.cbPerfil.SelectedIndex != -1){
                                        cbPerfil.Update();
                                        // The profile index is looked up by the chosen name in the
                                        // current lPerfis list.
                                        lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + imp.lPerfis[imp.lPerfis.IndexOf(cbPerfil.Text)] + "...";
                                        statusStrip.Update();
                                        // ImportStream takes the profile's position in lPerfis,
                                        // found by the name shown in the combo.
                                        imp.ImportStream(imp.lPerfis.IndexOf(cbPerfil.Text));
                                }
                                    
                                    
                                    
                                } else {
                                    // With profile filtering off, every profile is imported into
                                    // the same importer in list order, and the status names each
                                    // one as it goes.
                                    for (int x = 0; x < imp.lPerfis.Count; x++) {
                                        lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + imp.lPerfis[x] + "...";
                                        statusStrip.Update();
                                        imp.ImportStream(x);
                                    }
                                    cbPerfil.Enabled = false;
                                }
                            } else {
                                cbPerfil.Enabled = false;
                                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + "...";
                                statusStrip.Update();
                                imp.ImportStream(0);
                            }

                            // Nothing is shown and _impInstance stays null when the import found
                            // no card contents, so tree_BeforeExpand does nothing for this tree.
                            if (imp._CardContents.Count > 0) {
                                PreencheNodes(imp._CardContents);
                                LimpaNodesVazios(tree);
                                tree.Nodes[0].EnsureVisible();
                                AddTempNode();
                                _impInstance = imp;
                                btnConvert.Enabled = true;
                            }
                        } else {
                            lbStatus.Text = I18n.TXT("@InvalidFolder");
                            statusStrip.Update();
                        }
                    }
                    break;
                case Brands.Name.PLA:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.PRECISION_PLANTING:
                    // A null or empty folder skips the search and goes to the shapefile branch.
                    // Any .2020 file at any depth selects the PP importer.
                    string[] pps = new string[0];
                    if (!string.IsNullOrEmpty(selectedFolder))
                        pps = Directory.GetFiles(selectedFolder, "*.2020", SearchOption.AllDirectories);
                    if (pps.Length > 0) {
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        PopulatePP(selectedFolder);
                        btnConvert.Enabled = true;
                    } else {
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    }
                    break;
                case Brands.Name.RAVEN:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.SHP:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.SOLINFTEC:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.PRIVEREX:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.SELVATRO:
                    PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    break;
                case Brands.Name.BRIMETO:
                    // Case-sensitive substring test on the path, as with TASKDATA above.
                    if (selectedFolder.Contains("AgData")) {
                        ckbSubfolders.Enabled = false;
                        ckbWorkStatus.Enabled = true;
                        PopulateAgData(selectedFolder);
                        btnConvert.Enabled = true;
                    } else {
                        ckbSubfolders.Enabled = true;
                        ckbWorkStatus.Enabled = false;
                        PopulateFilesOnTreeView(selectedFolder, "*.shp", "SHAPEFILES");
                    }
                    break;
                case Brands.Name.BRIMETO_AG:
                    // Ignores selectedFolder. This brand's contents come from the connection made
                    // by ConnectBrimetoAg.
                    ConnectBrimetoAg();
                    break;
                case Brands.Name.VERION:
                    // Searches for files named exactly WorkReg.txt. Convert is enabled even before
                    // anything is found.
                    PopulateFilesOnTreeView(selectedFolder, "WorkReg.txt", I18n.TXT("@WORKS"));
                    btnConvert.Enabled = true;
                    break;
                default:
                    break;
            }
            Cursor = Cursors.Default;
            // The status text is cleared only when something was listed. Otherwise the analysing
            // or invalid-folder message stays visible.
            if (tree.Nodes.Count > 0) {
                this.tree.Nodes[0].EnsureVisible();
                lbStatus.Text = "";
            }
        }

        /// <summary>
        /// Hands node expansion to the importer kept in _impInstance. With null or any other type,
        /// the node opens without changes.
        /// </summary>
        private void tree_BeforeExpand(Object sender, TreeViewCancelEventArgs e) {
            if (_impInstance is Models.ADAPT) {
                FieldNodeExpandAdapt(e);
            } else if (_impInstance is Models.BRIMETO_AG) {
                FieldNodeExpandBrimetoAg(e);
            }
        }

        private void treeBrands_AfterSelect(object sender, TreeViewEventArgs e) {
            // Selections made by code (action Unknown) are ignored, so setting SelectedNode
            // programmatically does not rescan.
            if (e.Action == TreeViewAction.Unknown) {
                return;
            }
            treeBrands.SelectedImageIndex = e.Node.ImageIndex;
            // The node key must be a Brands.Name member. Enum.Parse throws on any other key.
            object enumVal = Enum.Parse(typeof(Brands.Name), e.Node.Name);
            _selectedBrand = (Brands.Name)enumVal;
            _currentOrgSelected = -2;
            // _showTapDialog is true only for this one call, so the TAP dialog can open here but
            // not in the LiberaControles call below.
            _showTapDialog = true;
            LiberaControles();
            _showTapDialog = false;
            // Rescans the folder chosen earlier with the new brand. With no folder chosen yet,
            // _mappedFolder is the empty string.
            PopulateContents(_mappedFolder);
            // PopulateContents may have switched checkboxes for a branch that then found nothing.
            // Calling LiberaControles again restores the brand's default states.
            if (tree.Nodes.Count == 0) {
                LiberaControles();
            }
        }


        /// <summary>
        /// Re-applying LiberaControles after the toggle restores the control states for the current
        /// brand.
        /// </summary>
        private void btnExpand_Click(object sender, EventArgs e) {
            ExpandCollapsePanel();
            LiberaControles();
        }

        /// <summary>
        /// Toggles the right-hand panel and the button arrow. On expand, the form widens before the
        /// panel is shown. On collapse, the panel is hidden before the form narrows. The change in
        /// width is 486 px each way, so repeated toggles return the form to its starting size and
        /// position.
        /// </summary>
        private void ExpandCollapsePanel() {
            if (splitContainer1.Panel2Collapsed) {
                ResizeForm(true);
                splitContainer1.Panel2Collapsed = false;
                btnExpand.Text = "<<";
            } else {
                splitContainer1.Panel2Collapsed = true;
                ResizeForm(false);
                btnExpand.Text = ">>";
            }
        }

    }
}
