/*
 * Runs a WinForms window that loads field-data card folders through ADAPT plugins, lists their
 * grower, farm and field content in a checkbox tree, and writes the checked items out as
 * shapefiles, or JSON when Program.outputFormat says so. Choosing a folder maps it to a temporary
 * drive letter and detects its layout from the folder name. It then loads the matching plugin and
 * fills the tree through CarregaStream and PreencheNodes, tagging field nodes with IDS records.
 * Import and Convert both run Importa on the BackgroundWorker. Importa walks the checked item
 * nodes and routes each through ExtraiDados to the boundary, guidance, flag or operation
 * extractor. The ToSHP writers then save files and append their paths to a transfer list. Fields
 * such as CLIENTE/FAZENDA/TALHAO, _dataModel, _catalog, _LLinhas, _worker and _e carry state
 * between these steps, so extraction must follow a folder load and run on the worker thread.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using AGK_Translation_Loader;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.ApplicationDataModel.Common;
using AgGateway.ADAPT.ApplicationDataModel.Documents;
using AgGateway.ADAPT.ApplicationDataModel.Equipment;
using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using AgGateway.ADAPT.ApplicationDataModel.Logistics;
using AgGateway.ADAPT.ApplicationDataModel.Products;
using AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers;
using AgGateway.ADAPT.ApplicationDataModel.Representations;
using AgGateway.ADAPT.ApplicationDataModel.Shapes;
using AgGateway.ADAPT.PluginManager;
using AgGateway.ADAPT.Representation.RepresentationSystem;
using AgGateway.ADAPT.Representation.UnitSystem.ExtensionMethods;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Serialization;
using DotSpatial.Topology;
using Newtonsoft.Json;
using Ookii.Dialogs.WinForms;
using READADAPT_CS;
using Teltano.FieldData;
using Teltano.IO;
using Teltano.Licensing;
using Teltano.Utils;
using Point = AgGateway.ADAPT.ApplicationDataModel.Shapes.Point;
using Polygon = AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon;
using LineString = AgGateway.ADAPT.ApplicationDataModel.Shapes.LineString;
using MultiPoint = AgGateway.ADAPT.ApplicationDataModel.Shapes.MultiPoint;
using MultiPolygon = AgGateway.ADAPT.ApplicationDataModel.Shapes.MultiPolygon;
using Field = AgGateway.ADAPT.ApplicationDataModel.Logistics.Field;
using LicenseProvider = Teltano.Licensing.LicenseProvider;

namespace JD_UI
{
    public partial class READADAPT : Form
    {
        /// <summary>
        /// Win32 call used by CopyDir to get the short (8.3) form of a target folder path. It
        /// returns 0 on failure, and CopyDir then skips the file it was about to copy.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern int GetShortPathName(
             string pathName,
             StringBuilder shortName,
             int cbShortName);
        /// <summary>
        /// Model most recently loaded by CarregaStream or made current by ExtraiDados.
        /// PreencheNodes, the Create-missing helpers and the extractors read this field rather than
        /// taking a parameter, so it must point at the model whose items are being processed.
        /// </summary>
        private ApplicationDataModel _dataModel;
        /// <summary>
        /// Catalog of _dataModel, kept in step with it. Guidance lookups search it, and the id
        /// repair helpers add placeholder growers, farms and fields to it.
        /// </summary>
        private Catalog _catalog;
        private PluginFactory _pluginFactory;
        /// <summary>
        /// Plugin chosen by CarregaPlugins from _tipoGS. It must be set before CarregaStream runs,
        /// because CarregaStream asks it whether the card is supported and then imports through it.
        /// </summary>
        private IPlugin _deerePlugin;
        public static string _pathAgroCAD = @"C:\Teltano\AgroCAD";
        public static string _pathPlugins = @"C:\Teltano\AgroCAD\ADAPT\Plugins";
        public static string _pathExport = @"C:\Teltano\AgroCAD\Data";
        /// <summary>
        /// Transfer list: GravaNomeSHP and GravaNomeJSon append one saved file path per line. It is
        /// derived from _pathExport when the type initialises, which is why the constructor
        /// rebuilds it when it switches the export folder.
        /// </summary>
        public static string _arqGra = _pathExport + "\\ltransfer.TXT";
        public string _pathTemp = Path.Combine(Path.GetTempPath(), "AgroCAD");
        /// <summary>
        /// Both letters are replaced by Subst.GetAvailable before each mapping. Their starting
        /// values only decide which letters the constructor unmaps at startup.
        /// </summary>
        private char letra = 'B'; //drive temporario para os repositórios de dados
        private char letra2 = 'A'; //drive temporario dos arquivos de dados (evitar longpath ou caractares ñ PT chars)
        public bool FolderOK = false;
        private string _tipoGS = "";
        private string _tipoItem = "";
        /// <summary>
        /// First two letters of the UI language code, e.g. 'pt' from 'pt-BR'. Importa chooses the
        /// rate attribute names from it; any language other than pt, en or es leaves those names
        /// empty.
        /// </summary>
        private string lang = I18n.language.Substring(0, 2);
        public string selectedFolder = "";
        public string calledFrom = "";
        /// <summary>
        /// Share of points to keep, set by the track bar to 100, 90, ..., 10. It is static and
        /// appears in every points file name and in unnamed line file names.
        /// </summary>
        public static int _percent = 100;
        public static string nomeDir = "";
        /// <summary>
        /// 100 / _percent, e.g. 2.0 at 50 %. It stays at 0 until the track bar first changes, even
        /// though _percent starts at 100.
        /// </summary>
        public double _fator = 0;
        /// <summary>
        /// Maximum gap, in metres measured between UTM coordinates, for consecutive recording
        /// points in ToSHP_Pontos to stay on the same line. It is edited through txtDistLiga and
        /// read on Leave.
        /// </summary>
        public double _distLiga = 2.5;
        /// <summary>
        /// Implement width handed to the coverage builder in ToSHP_Pontos; a width of 0 there means
        /// no real width is known.
        /// </summary>
        internal double _impWidth;
        public int _qtPontosImportados = 0;
        public int _qtPontosIgnorados = 0;
        public int _qtPontosTotal = 0;
        public int qtPtsInvalidos = 0;
        public int qtPtsFiltrados = 0;
        /// <summary>
        /// The AB-curve single-or-all question is asked once: singleABSet records that it was asked
        /// and _singleAB keeps the answer, so later curves reuse it without prompting.
        /// </summary>
        internal bool _singleAB = false;
        internal bool singleABSet = false;
        /// <summary>
        /// True for Convert and false for Import. When false, GravaNomeSHP appends to the transfer
        /// list and the worker's completion handler ends the process. When true, nothing is listed
        /// and the window stays open.
        /// </summary>
        private bool _soConverte;
        /// <summary>
        /// Raised when any checked item produced no output, so Importa shows one summary message at
        /// the end instead of one per item.
        /// </summary>
        internal bool _anyEmpty = false;

        /// <summary>
        /// Names of the field currently being extracted. ExtraiDados sets them and every writer
        /// reads them, both for file names and for attribute columns.
        /// </summary>
        public string CLIENTE = "";
        public string FAZENDA = "";
        public string TALHAO = "";
        internal string SIGNAL_ATT = I18n.TXT("@SignalType");
        internal string MACHINE_ATT = "MACHINE";
        /// <summary>
        /// Rate attribute names chosen per language in Importa before any item is processed.
        /// </summary>
        internal string RATETARGET_ATT = "";
        internal string RATEACTUAL_ATT = "";
        /// <summary>
        /// Text put in place of each '.' in generated shapefile names before the extension is
        /// added, so dots from dates or percentages don't end up in the base name.
        /// </summary>
        internal static string _charReplace = "";
        /// <summary>
        /// Attribute values arrive with '.' as the decimal point and are rewritten with the current
        /// culture's separator before being stored, e.g. '2.5' becomes '2,5' under pt-BR.
        /// </summary>
        internal string _decimalSeparator = NumberFormatInfo.CurrentInfo.NumberDecimalSeparator;
        internal CultureInfo _invariantCulture = CultureInfo.InvariantCulture;
        /// <summary>
        /// One IDS per field node added by PreencheNodes. An empty list means nothing is loaded,
        /// which LiberaImport and ImportStream_Click both test.
        /// </summary>
        private List<IDS> _CardContents = new List<IDS>();
        /// <summary>
        /// Text of the placeholder child that AddTempNode puts under fields with no children, so
        /// the tree shows an expand box for them.
        /// </summary>
        private string _charTemp = "$$$";
        private string secret = "<LICENSE_SECRET>";
        /// <summary>
        /// Pairs an attribute key as found in the data with the shortened, deduplicated column name
        /// TrataColunas gave it, so EncontraColuna can find the column for each value.
        /// </summary>
        private struct Colunas
        {
            public string Original { get; set; }
            public string Tratada { get; set; }
        }

        /// <summary>
        /// Point array of the last flag export; ExtraiFlags resets it to empty before filling it.
        /// </summary>
        private SpatialValue[] LFINAL = new SpatialValue[0];
        private List<List<string>> _LDados = new List<List<string>>();
        /// <summary>
        /// Line or polygon list being built for the current write. ExtraiBoundaries,
        /// ExtraiGuidances and ToSHP_Pontos each replace it with a fresh list, so it never mixes
        /// two items.
        /// </summary>
        private List<LINHAS> _LLinhas = new List<LINHAS>();
        /// <summary>
        /// Grows with every TrataColunas call. EncontraColuna uses FindIndex, which returns the
        /// first match, so an original key keeps the short name it received the first time.
        /// </summary>
        private List<Colunas> _LColunas = new List<Colunas>();

        // Linha ou polígono a gravar no shape
        private class LINHAS
        {
            public List<Point> PONTOS;
            public string PRODUTO;
            /// <summary>
            /// Optional label. ToSHP_Linhas looks only at the first element's NOME: when it is set,
            /// the file gets client, farm, field and name columns; when it is null, the file gets
            /// no attribute columns and the percentage is added to its name.
            /// </summary>
            public string NOME;

            public LINHAS(List<Point> pts, string prod)
            {
                PONTOS = pts;
                PRODUTO = prod;
            }

            public LINHAS(List<Point> pts, string prod, string nome)
            {
                PONTOS = pts;
                PRODUTO = prod;
                NOME = nome;
            }
        }

        // Conteúdo de um talhão (cliente / fazenda / talhão)
        private class IDS
        {
            /// <summary>
            /// Model that loaded this field. ExtraiDados makes it current before extracting, which
            /// lets fields from several folders or profiles share one tree.
            /// </summary>
            public ApplicationDataModel dataModel;
            public int CLIENTE_ID;
            public string CLIENTE_NOME;
            public int FAZENDA_ID;
            public string FAZENDA_NOME;
            public int TALHAO_ID;
            public string TALHAO_NOME;
            /// <summary>
            /// The constructor leaves these lists null; ExtraiDados calls Find on OPERACOES for
            /// every item and on GUIDANCES or FLAGS for matching labels, so they must be filled
            /// before extraction.
            /// </summary>
            public List<OperacaoCampo> OPERACOES;
            public FieldBoundary LIMITES;
            public List<Trajetorias> GUIDANCES;
            public List<Flags> FLAGS;

            public IDS(string client_name, int client_id, string farm_name, int farm_id, string field_name, int field_id)
            {
                CLIENTE_NOME = client_name;
                CLIENTE_ID = client_id;
                FAZENDA_NOME = farm_name;
                FAZENDA_ID = farm_id;
                TALHAO_NOME = field_name;
                TALHAO_ID = field_id;
            }
        }

        // Operação realizada no talhão
        private class OperacaoCampo
        {
            public string OPERACAO;
            public string NOME_OPERACAO;
            public string PRODUTO;
            public int? PRODUTO_ID;
            public string NOME_TELA;
            public List<LoggedData> LOGS;
            public List<OperationData> LOPDATAS;
            public DateTime DATA;

            public OperacaoCampo(string op_tipo, string op_name, string product, int? product_id, DateTime data, List<LoggedData> logs, List<OperationData> opdatas)
            {
                OPERACAO = op_tipo;
                NOME_OPERACAO = op_name;
                PRODUTO = product;
                PRODUTO_ID = product_id;
                // When the task has no real name ('TaskName' or empty), the label leaves the name
                // out and NOME_OPERACAO takes the operation type instead. For type Harvesting and
                // product Soy, the label is '(Harvesting) Soy (' + date + ')'. The date is
                // formatted with the current culture, and ExtraiDados matches the whole label,
                // date included.
                if (op_name == "TaskName" | op_name == "")
                {
                    NOME_TELA = "(" + op_tipo + ") " + product + " (" + data.ToString() + ")";
                    NOME_OPERACAO = op_tipo;
                }
                else
                {
                    NOME_TELA = "(" + op_tipo + ") " + op_name + " - " + product + " (" + data.ToString() + ")";
                }
                DATA = data;
                LOGS = logs;
                LOPDATAS = opdatas;
            }
        }

        // Grupo de linhas guia do talhão
        private class Trajetorias
        {
            public string TIPO;
            public string NOME;
            public string NOME_TELA;
            public GuidanceGroup GRUPO;

            public Trajetorias(string type, string name, GuidanceGroup group)
            {
                TIPO = type;
                NOME = name;
                // The '(type) name' label is what ExtraiDados compares with the node text, and
                // TIPO is what ExtraiGuidances compares with the translated guidance names, so
                // TIPO must hold the translated text.
                NOME_TELA = "(" + type + ") " + name;
                GRUPO = group;
            }
        }

        // Marcações (flags) do talhão
        private class Flags
        {
            public string NOME;
            public string NOME_TELA;
            public List<ShapeReferenceLayer> FLAGS;

            public Flags(string name, List<ShapeReferenceLayer> flags)
            {
                // Falls back to 'FLAGS' when the translation is empty. NOME_TELA becomes '(title)
                // ' followed by the friendly text of the raw name, e.g. a 'Rocks' layer shows the
                // translated rocks text.
                string titulo = I18n.TXT("@Adapt_obj_Flags");
                if (titulo == "")
                    titulo = "FLAGS";
                NOME = name;
                NOME_TELA = "(" + titulo + ") " + NomeAmigavel(name);
                FLAGS = flags;
            }
        }

        #region [##### FUNÇÕES DIVERSAS #####]
        // Constructor
        BackgroundWorker _worker = null;
        /// <summary>
        /// Worker and event args saved by bgw_DoWork. The extractors and writers take no such
        /// parameters, so they use these fields to poll CancellationPending and to set Cancel.
        /// </summary>
        DoWorkEventArgs _e = null;

        /// <summary>
        /// Startup order: build the controls, initialise licensing and store whether the JD-IMP
        /// feature validates, release leftover drive mappings, choose the export folder, translate
        /// the labels, fill the auto-select list, and finally set the status and button state.
        /// </summary>
        public READADAPT()
        {
            InitializeComponent();

            // Add license to environment
            LicenseProvider.Initialize(secret, "");
            // Check if reader is licensed
            authorized = LicenseProvider.ValidateFeature("JD-IMP");

            try
            {
                // Clears mappings that a previous run may have left on these letters; failures,
                // such as when nothing is mapped, are ignored.
                Subst.UnmapDrive(letra);
                Subst.UnmapDrive(letra2);
            }
            catch { }
            // Uses the 'Dados' folder when 'Data' does not exist. _arqGra has to be rebuilt
            // because it was built from the old path.
            if (!Directory.Exists(_pathExport.Replace('\\', Path.DirectorySeparatorChar)))
            {
                _pathExport = @"C:\Teltano\AgroCAD\Dados";
                _arqGra = _pathExport + "\\ltransfer.TXT";
            }

            this.Text = I18n.TXT("@Adapt_APPNAME");
            lbVersao.Text = I18n.TXT("@VERSAO") + ": " + base.ProductVersion.ToString();

            gb0.Text = I18n.TXT("@Adapt_gb0");
            gb1.Text = I18n.TXT("@Adapt_gb1");
            gb2.Text = I18n.TXT("@Adapt_gb2");
            gb3.Text = I18n.TXT("@Adapt_gb3");
            gb5.Text = I18n.TXT("@Adapt_gb5");

            ckbTotal.Text = I18n.TXT("@Adapt_ckbTotal");
            ckbMultiFolder.Text = I18n.TXT("@Adapt_ckbMultiFolder");
            ckbWorkStatus.Text = I18n.TXT("@Adapt_ckbWorkStatus");
            ckbYieldCana.Text = I18n.TXT("@Adapt_ckbYieldCana");
            ckbCoverages.Text = I18n.TXT("@Adapt_ckbCoverages");
            ckbLinesSHP.Text = I18n.TXT("@Adapt_ckbLinesSHP");
            lbDistLiga.Text = I18n.TXT("@Adapt_lbDistLiga");
            btnImportStream.Text = I18n.TXT("@Adapt_btnImportStream");
            btnConvert.Text = I18n.TXT("@Adapt_btnConvert");
            btnStop.Text = I18n.TXT("@Adapt_btnStop");
            btnExpandFields.Text = I18n.TXT("@Adapt_btnExpandFields");
            // In JSON mode the Import button is relabelled as a converter of the selected items,
            // and the auto-select list offers only the five operation categories instead of also
            // listing boundary, guidance and flags.
            if (Program.outputFormat != "JSON")
            {
                this.btnImport.Text = I18n.TXT("@Adapt_btnImport");
            }
            else
            {
                this.btnImport.Text = "Converter itens selecionados";
            }
            lbSelect.Text = I18n.TXT("@AUTOSELECT") + ":"; ;
            if (Program.outputFormat != "JSON")
            {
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
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Unknown"));
            }
            else
            {
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Planting"));
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Harvesting"));
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Fertilizing"));
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Tillage"));
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Unknown"));
            }

            // No folder is chosen yet, so this shows the choose-folder status and leaves both
            // action buttons disabled.
            LiberaImport();
        }
        private void Testes()
        {
        }

        public bool authorized { get; private set; }

        /// <summary>
        /// Every message goes through the DPI helper before default handling. Non-client scaling is
        /// therefore enabled at WM_NCCREATE, and SetUserFonts runs when the window's DPI changes.
        /// </summary>
        protected override void DefWndProc(ref Message m)
        {
            DPI_Per_Monitor.Check_WM_DPICHANGED_WM_NCCREATE(SetUserFonts, m, this.Handle);
            base.DefWndProc(ref m);
        }

        /// <summary>
        /// Font height in pixels is 6 times the horizontal factor, e.g. 9 px at 144 DPI (factor
        /// 1.5); the vertical factor is unused. Controls that set their own font, such as lbStatus
        /// and lbVersao, keep it.
        /// </summary>
        private void SetUserFonts(float scaleFactorX, float scaleFactorY)
        {
            this.Font = new Font(this.Font.FontFamily, 6f * scaleFactorX, GraphicsUnit.Pixel);
        }

        /// <summary>
        /// Runs on the worker thread, so every control change is marshalled with Invoke. _worker
        /// and _e are stored before any extraction so that the deeper methods can see cancellation,
        /// and only the 'Importa' argument does any work.
        /// </summary>
        private void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            this.Invoke((Action)(() => this.Cursor = Cursors.WaitCursor));
            btnStop.Invoke((Action)(() => btnStop.Enabled = true));
            btnImport.Invoke((Action)(() => btnImport.Enabled = false));
            btnFolder.Invoke((Action)(() => btnFolder.Enabled = false));

            BackgroundWorker worker = sender as BackgroundWorker;
            _worker = worker;
            _e = e;

            // A cancel requested before the run begins ends it before any data is touched.
            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return;
            }

            calledFrom = e.Argument.ToString();

            if (calledFrom == "Importa")
            {
                btnConvert.Invoke((Action)(() => btnConvert.Enabled = false));
                btnImport.Invoke((Action)(() => btnImport.Enabled = false));

                Importa();

                // Importa catches its own exceptions and returns early on cancel, so these buttons
                // are re-enabled after a finished, failed or cancelled run alike.
                btnConvert.Invoke((Action)(() => btnConvert.Enabled = true));
                btnImport.Invoke((Action)(() => btnImport.Enabled = true));
            }
        }
        /// <summary>
        /// Runs back on the UI thread. After an Import run (_soConverte false) it drops both drive
        /// mappings and ends the process with exit code 1, leaving the transfer list on disk. After
        /// a Convert run the window stays open for more selections.
        /// </summary>
        private void bgw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            btnFolder.Enabled = true;
            btnStop.Enabled = false;
            pbrImport.Visible = false;
            this.Cursor = Cursors.Default;
            if (!_soConverte)
            {
                try
                {
                    Subst.UnmapDrive(letra);
                    Subst.UnmapDrive(letra2);
                }
                catch { }
                Environment.Exit(1);
            }
        }

        private void bgw_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
        }

        /// <summary>
        /// Requests cancellation and pumps the message loop until the worker stops, so that the
        /// worker's pending Invoke calls can still run while the UI thread waits. The component is
        /// then disposed.
        /// </summary>
        private void CancelaBackgroundSafe()
        {
            if (bgw.IsBusy)
                bgw.CancelAsync();
            while (bgw.IsBusy)
            {
                Application.DoEvents();
            }
            bgw.Dispose();
        }
        private void btnStop_Click(object sender, EventArgs e)
        {
            CancelaBackgroundSafe();
            btnStop.Enabled = false;
            // The interrupted status is shown only when an import job was running.
            if (calledFrom == "Importa")
            {
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Interromper");
                lbStatus.Refresh();
            }
        }

        // Fecha drives temporárias do Windows
        private void READADAPT_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                Subst.UnmapDrive(letra);
                Subst.UnmapDrive(letra2);
            }
            catch { }
        }

        /// <summary>
        /// Import and Convert start the same 'Importa' job. Only _soConverte differs, which decides
        /// whether files go into the transfer list and whether the process exits when the job
        /// completes.
        /// </summary>
        private void btnImport_Click(object sender, EventArgs e)
        {
            _soConverte = false;
            CancelaBackgroundSafe();
            bgw.RunWorkerAsync("Importa");
        }
        private void btnConvert_Click(object sender, EventArgs e)
        {
            _soConverte = true;
            CancelaBackgroundSafe();
            bgw.RunWorkerAsync("Importa");
        }

        private void ckbLinesSHP_CheckedChanged(object sender, EventArgs e)
        {
            // The joining distance only matters when lines are generated, so the box is editable
            // only then.
            txtDistLiga.Enabled = ckbLinesSHP.Checked;
        }
        private void txtDistLiga_TextChanged(object sender, EventArgs e)
        {
            if (Regex.IsMatch(txtDistLiga.Text, "  ^ [0-9]"))
                txtDistLiga.Text = "";
        }
        private void txtDistLiga_KeyPress(object sender, KeyPressEventArgs e)
        {
            // allows 0-9, backspace, and decimal
            if ((!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && (e.KeyChar != '.')))
            {
                e.Handled = true;
            }
        }
        /// <summary>
        /// InvariantCulture makes '.' the decimal point, matching the key filter. If the text does
        /// not parse, e.g. '2.5.1' or an empty box, TryParse sets _distLiga to 0.
        /// </summary>
        private void txtDistLiga_Leave(object sender, EventArgs e)
        {
            double.TryParse(txtDistLiga.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out _distLiga);
        }
        private void btnFolder_Click(object sender, EventArgs e)
        {
            string fold = txtCaminho.Text;

            if (string.IsNullOrEmpty(fold))
            {
                fold = Environment.GetFolderPath(
               Environment.SpecialFolder.Desktop
               );
            }
            fold += "\\";
            VistaFolderBrowserDialog openFileDialog1 = new VistaFolderBrowserDialog()
            {
                Description = I18n.TXT("@JD_EXP_Folder_Browse"),
                ShowNewFolderButton = true,
                UseDescriptionForTitle = true
            };
            DialogResult ch;

            ch = openFileDialog1.ShowDialog();

            if (ch == DialogResult.Cancel)
            {
                return;
            }
            if (ch == DialogResult.OK)
            {
                // Single-folder mode discards the previously loaded card. Multi-folder mode keeps
                // the existing nodes and IDS records, so several selections build up in one tree.
                if (!ckbMultiFolder.Checked)
                    DeleteCardContentsFromMemory();
                cbPerfil.Items.Clear();
                cbPerfil.SelectedIndex = -1;
                cbPerfil.Text = String.Empty;
                selectedFolder = openFileDialog1.SelectedPath;
                FolderOK = true;
                txtCaminho.Text = selectedFolder;
            }

            // Drops both mappings before new ones are made, so a second folder choice does not
            // stack drive letters.
            try
            {
                Subst.UnmapDrive(letra);
                Subst.UnmapDrive(letra2);
            }
            catch { }
            string pathAlt = selectedFolder;
            string stFile = "";

            DirectoryInfo info = new DirectoryInfo(selectedFolder);
            // The root of a drive has no parent to map and keeps its own path.
            if (info.Parent != null)
            {
                pathAlt = info.Parent.FullName;
                stFile = info.Name;

                // Maps the parent folder to a free drive letter and rebuilds the path as letter +
                // ':\' + last segment. The last segment is kept so IsJDFolder can still test the
                // ending, e.g. C:\a\b\GS3_2630 becomes X:\GS3_2630.
                letra2 = Subst.GetAvailable();
                Subst.MapDrive(letra2, pathAlt);
                selectedFolder = letra2.ToString() + @":\" + stFile;
            }
            // Multi-folder toggling is locked once a folder has been chosen. It is unlocked again
            // only on the single-folder path when no layout is recognised.
            ckbMultiFolder.Enabled = false;
            if (IsJDFolder(selectedFolder, out _tipoGS))
            {
                // A new load deletes the old transfer list, so the list names only files written
                // after this choice.
                if (File.Exists(_arqGra))
                    File.Delete(_arqGra);
                CarregaPlugins();
                tree.Enabled = true;

                // Profile layouts list their subfolders in cbPerfil. In single mode the content
                // loads at once only if a profile is already selected, which PreenchePerfil does
                // when there is exactly one. In multi mode every profile is loaded in turn into
                // the same tree, and the combo is then locked.
                if (_tipoGS == "GS3_2630" | _tipoGS == "GS2_1800" | _tipoGS.StartsWith("Command_Center"))
                {
                    btnImportStream.Enabled = false;
                    cbPerfil.Enabled = true;
                    PreenchePerfil(selectedFolder);
                    if (!ckbMultiFolder.Checked)
                    {
                        if (cbPerfil.SelectedIndex != -1)
                        {
                            ImportStream_Click(sender, e);
                        }
                    }
                    else
                    {
                        for (int i = 0; i < cbPerfil.Items.Count; i++)
                        {
                            cbPerfil.SelectedIndex = i;
                            ImportStream_Click(sender, e);
                        }
                        cbPerfil.Enabled = false;
                    }
                }
                else
                {
                    btnImportStream.Enabled = true;
                    cbPerfil.Enabled = false;
                    ImportStream_Click(sender, e);
                }
                // In multi mode the expand placeholders are added after all profiles have loaded;
                // in single mode ImportStream_Click adds them itself.
                if (ckbMultiFolder.Checked)
                {
                    AddTempNode();
                }
            }
            else if (ckbMultiFolder.Checked)
            {
                // Scans two levels down: each child of the chosen folder is a type folder whose
                // own children are tested as card folders, e.g. chosen\type\GS3_2630.
                // selectedFolder points at each hit while it loads and is restored afterwards.
                string tmpFolder = selectedFolder;
                DirectoryInfo dirInfo = new DirectoryInfo(selectedFolder);
                string[] tiposProjeto = Directory.GetDirectories(dirInfo.FullName);
                if (tiposProjeto.Length > 0)
                {
                    if (File.Exists(_arqGra))
                        File.Delete(_arqGra);
                    foreach (string tipo in tiposProjeto)
                    {
                        string[] pastas = Directory.GetDirectories(tipo);
                        foreach (string pasta in pastas)
                        {
                            if (IsJDFolder(pasta, out _tipoGS))
                            {
                                selectedFolder = pasta;
                                CarregaPlugins();
                                tree.Enabled = true;

                                // Here every type starting with "GS" or "Command_Center" goes
                                // through the profile list, a wider test than the single-folder
                                // one above.
                                if (_tipoGS.StartsWith("GS") | _tipoGS.StartsWith("Command_Center"))
                                {
                                    btnImportStream.Enabled = false;
                                    cbPerfil.Enabled = true;
                                    PreenchePerfil(selectedFolder);
                                    for (int i = 0; i < cbPerfil.Items.Count; i++)
                                    {
                                        cbPerfil.SelectedIndex = i;
                                        ImportStream_Click(sender, e);
                                    }
                                    cbPerfil.Enabled = false;
                                }
                                else
                                {
                                    btnImportStream.Enabled = true;
                                    cbPerfil.Enabled = false;
                                    ImportStream_Click(sender, e);
                                }
                            }
                        }
                    }
                    AddTempNode();
                    selectedFolder = tmpFolder;
                }
                else
                {
                    // Without subfolders there is nothing to scan, so the tree and loaders stay
                    // disabled and the layout is cleared.
                    tree.Enabled = false;
                    btnImportStream.Enabled = false;
                    cbPerfil.Enabled = false;
                    _tipoGS = "";
                }
            }
            else
            {
                tree.Enabled = false;
                btnImportStream.Enabled = false;
                cbPerfil.Enabled = false;
                _tipoGS = "";
                ckbMultiFolder.Enabled = true;
            }

            // Expanding all fields only makes sense once at least one grower node exists.
            if (tree.Nodes.Count > 0)
            {
                btnExpandFields.Enabled = true;
            }

            LiberaImport();
        }

        /// <summary>
        /// Lists the subfolder names as profiles. ImportStream_Click later uses the combo index
        /// both to pick a GetDirectories entry and as the plugin document index, so both rely on
        /// the same enumeration order. With exactly one profile it is selected automatically.
        /// </summary>
        private void PreenchePerfil(string selectedFolder)
        {
            cbPerfil.Enabled = true;
            cbPerfil.Items.Clear();
            string[] subdirectoryEntries = Directory.GetDirectories(selectedFolder.Replace('\\', Path.DirectorySeparatorChar));
            foreach (string subdirectory in subdirectoryEntries)
            {
                DirectoryInfo info = new DirectoryInfo(subdirectory);
                cbPerfil.Items.Add(info.Name);
            }
            if (cbPerfil.Items.Count == 1)
            {
                cbPerfil.SelectedIndex = 0;
                btnImportStream.Enabled = true;
            }
        }

        /// <summary>
        /// The bar runs 0..9 right-to-left, and position p keeps (10 - p) * 10 percent. For
        /// example, p = 3 gives 70 % and _fator = 100 / 70 ≈ 1.43. Position 9 gives 10 %, so
        /// _percent never reaches 0.
        /// </summary>
        private void trackBar_ValueChanged(object sender, EventArgs e)
        {
            int posicao = trackBar.Value;
            _percent = (10 - posicao) * 10;
            _fator = 100.0 / _percent;
        }

        /// <summary>
        /// Ready means a folder was chosen, content was loaded, and at least one item node on the
        /// fourth level is checked. The break leaves only the innermost loop, so the walk goes on,
        /// but the result is the same. In JSON mode Convert stays disabled and Import follows
        /// readiness.
        /// </summary>
        private void LiberaImport()
        {
            bool isReady = false;
            if (FolderOK)
            {
                if (_CardContents.Count == 0)
                {
                    lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Content");
                }
                else
                {
                    bool selected = false;
                    foreach (TreeNode item in tree.Nodes)
                    {
                        foreach (TreeNode subItem in item.Nodes)
                        {
                            foreach (TreeNode subsubItem in subItem.Nodes)
                            {
                                foreach (TreeNode subsubsubItem in subsubItem.Nodes)
                                {
                                    if (subsubsubItem.Checked)
                                    {
                                        selected = true;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    if (!selected)
                    {
                        lbStatus.Text = I18n.TXT("@Adapt_lbStatus_SemSelecao");
                        isReady = false;
                    }
                    else
                    {
                        lbStatus.Text = "";
                        isReady = true;
                    }
                }
            }
            else
            {
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Pasta");
                isReady = false;
            }
            if (Program.outputFormat != "JSON")
            {
                btnConvert.Enabled = isReady;
                btnImport.Enabled = isReady;
            }
            else
            {
                btnConvert.Enabled = false;
                btnImport.Enabled = isReady;
            }
        }
        /// <summary>
        /// Only mouse clicks cascade. Checks set by code, including the cascade's own checks, raise
        /// AfterCheck with another action and do not recurse. The cascade reaches only expanded
        /// nodes: the clicked node must be expanded, and a collapsed farm or field keeps its
        /// children's state.
        /// </summary>
        private void tree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            if (e.Action == TreeViewAction.ByMouse)
            {
                int level = e.Node.Level;
                switch (level)
                {
                    case 0: // cliente
                        if (e.Node.IsExpanded)
                        {
                            foreach (TreeNode subNode in e.Node.Nodes)
                            {
                                if (subNode.IsExpanded)
                                {
                                    subNode.Checked = e.Node.Checked;
                                    foreach (TreeNode subsubNode in subNode.Nodes)
                                    {
                                        if (subsubNode.IsExpanded)
                                        {
                                            subsubNode.Checked = e.Node.Checked;
                                            foreach (TreeNode subsubsubNode in subsubNode.Nodes)
                                            {
                                                subsubsubNode.Checked = e.Node.Checked;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        break;
                    case 1: // fazenda
                        if (e.Node.IsExpanded)
                        {
                            foreach (TreeNode subNode in e.Node.Nodes)
                            {
                                if (subNode.IsExpanded)
                                {
                                    subNode.Checked = e.Node.Checked;
                                    foreach (TreeNode subsubNode in subNode.Nodes)
                                    {
                                        subsubNode.Checked = e.Node.Checked;
                                    }
                                }
                            }
                        }
                        break;
                    case 2: // Talhão
                        if (e.Node.IsExpanded)
                        {
                            foreach (TreeNode subNode in e.Node.Nodes)
                            {
                                subNode.Checked = e.Node.Checked;
                            }
                        }
                        break;
                    default: // Atividade
                        break;
                }
            }
            LiberaImport();
        }
        /// <summary>
        /// ExpandAll expands every node and raises BeforeExpand for each one, so whatever
        /// tree_BeforeExpand does runs for all fields in one pass. BeginUpdate and EndUpdate hold
        /// off redrawing until it finishes.
        /// </summary>
        private void btnExpandFields_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show(I18n.TXT("@Adapt_btnExpandFieldsMsg"), I18n.TXT("@Adapt_APPNAME"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
            {
                ckbMultiFolder.Enabled = false;
                this.btnExpandFields.Enabled = false;
                btnImportStream.Enabled = true;
                btnImportStream.Text = I18n.TXT("@Adapt_carregando");
                btnImportStream.Refresh();
                tree.BeginUpdate();
                tree.ExpandAll();
                tree.EndUpdate();
                tree.Nodes[0].EnsureVisible();
                btnImportStream.Enabled = false;
                btnImportStream.Text = I18n.TXT("@Adapt_btnImportStream");
                btnImportStream.Enabled = false;
            }
        }
        /// <summary>
        /// Loads the chosen folder into the tree. It picks the loading path by _tipoGS and fills
        /// nodes from each loaded model. It then removes farms and growers with nothing under them,
        /// adds expand placeholders in single mode, and recomputes readiness.
        /// </summary>
        private void ImportStream_Click(object sender, EventArgs e)
        {
            if (!ckbMultiFolder.Checked)
            {
                DeleteCardContentsFromMemory();
            }
            btnConvert.Enabled = false;
            btnImport.Enabled = false;
            trackBar.Enabled = false;
            this.Cursor = Cursors.WaitCursor;
            btnImportStream.Text = I18n.TXT("@Adapt_carregando");
            btnImportStream.Refresh();

            List<AgGateway.ADAPT.ApplicationDataModel.ADM.ApplicationDataModel> dataModels = new List<AgGateway.ADAPT.ApplicationDataModel.ADM.ApplicationDataModel>();
            DirectoryInfo dirInfo = new DirectoryInfo(selectedFolder.Replace('\\', Path.DirectorySeparatorChar));
            if (_tipoGS == "GS3_2630")
            {
                // For GS3_2630 and the profile layouts, cbPerfil.SelectedIndex picks both the
                // subfolder name shown here and the document loaded, so it must not be -1.
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + dirInfo.GetDirectories()[cbPerfil.SelectedIndex].Name + "...";
                lbStatus.Refresh();
                // A card folder whose parent is the Desktop is copied with its subfolders into a
                // cleared temp folder mapped to its own letter. It is then loaded from letter +
                // ':\GS3_2630'.
                if (dirInfo.Parent.FullName == Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
                {
                    try
                    {
                        Subst.UnmapDrive(letra);
                    }
                    catch { }
                    if (Directory.Exists(_pathTemp))
                        ExcluiPastasRecursivo(_pathTemp);
                    Directory.CreateDirectory(_pathTemp);
                    letra = Subst.GetAvailable();
                    Subst.MapDrive(letra, _pathTemp);
                    string pathTemp = letra.ToString() + @":\";
                    CopyDir(selectedFolder, pathTemp, true);
                    selectedFolder = Path.Combine(pathTemp, "GS3_2630");
                }
                CarregaStream(cbPerfil.SelectedIndex);
                if (_dataModel == null)
                {
                    this.Cursor = Cursors.Default;
                    return;
                }
                PreencheNodes(_dataModel);
            }
            else if (_tipoGS == "JD-Data")
            {
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + dirInfo.Name + "...";
                lbStatus.Refresh();
                DirectoryInfo dirInfoParent = new DirectoryInfo(selectedFolder.Replace('\\', Path.DirectorySeparatorChar));
                // Sums every file size under the folder. Above 209,715,200 bytes (200 * 1024 *
                // 1024), the log folders are split into separate FDM_n copies by SplitDir, and
                // each copy is loaded as its own model and added to the tree.
                var folderSize = Task.Run(() => dirInfoParent.EnumerateFiles("*", SearchOption.AllDirectories)
                    .Sum(file => file.Length)).ConfigureAwait(false);
                if (folderSize.GetAwaiter().GetResult() > 209715200) // titan's restrict: 200 MB 
                {
                    if (Directory.Exists(_pathTemp))
                        ExcluiPastasRecursivo(_pathTemp);
                    Directory.CreateDirectory(_pathTemp);
                    letra = Subst.GetAvailable();
                    Subst.MapDrive(letra, _pathTemp);
                    string pathTemp = letra.ToString() + @":\";
                    SplitDir(selectedFolder + @"\log", pathTemp);
                    foreach (string newFolder in Directory.EnumerateDirectories(pathTemp))
                    {
                        selectedFolder = Path.Combine(newFolder, "JD-Data");
                        AgGateway.ADAPT.ApplicationDataModel.ADM.ApplicationDataModel aux_dataModel = CarregaStream(0);
                        if (aux_dataModel != null)
                        {
                            dataModels.Add(aux_dataModel);
                            PreencheNodes(aux_dataModel);
                        }
                    }
                }
                else
                {
                    string oriFolder = selectedFolder;
                    foreach (string orifolder in new[] { oriFolder })
                    {
                        // CarregaStream reads selectedFolder, which still names the chosen JD-Data
                        // folder here, and loads document 0.
                        AgGateway.ADAPT.ApplicationDataModel.ADM.ApplicationDataModel aux_dataModel = CarregaStream(0);
                        if (aux_dataModel != null)
                        {
                            dataModels.Add(aux_dataModel);
                            PreencheNodes(aux_dataModel);
                        }
                    }
                }
            }
            else if (_tipoGS == "GS2_2600")
            {
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + dirInfo.Name + "...";
                lbStatus.Refresh();
                CarregaStream(0);
                if (_dataModel == null)
                {
                    this.Cursor = Cursors.Default;
                    return;
                }
                PreencheNodes(_dataModel);
            }
            else if (_tipoGS == "GS2_1800")
            {
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + dirInfo.GetDirectories()[cbPerfil.SelectedIndex].Name + "...";
                lbStatus.Refresh();
                CarregaStream(cbPerfil.SelectedIndex);
                if (_dataModel == null)
                {
                    this.Cursor = Cursors.Default;
                    return;
                }
                PreencheNodes(_dataModel);
            }
            else if (_tipoGS == "Command_Center")
            {
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + dirInfo.GetDirectories()[cbPerfil.SelectedIndex].Name + "...";
                lbStatus.Refresh();
                CarregaStream(cbPerfil.SelectedIndex);
                if (_dataModel == null)
                {
                    this.Cursor = Cursors.Default;
                    return;
                }
                PreencheNodes(_dataModel);
            }

            // Nothing loaded: the cursor is restored and the tree is left as it is.
            if (_CardContents == null)
            {
                this.Cursor = Cursors.Default;
                return;
            }
            if (_CardContents.Count == 0)
            {
                this.Cursor = Cursors.Default;
                return;
            }

            // remove vazios
            LimpaNodesVazios(tree);

            // seleciona 1o
            tree.Nodes[0].EnsureVisible();

            // In multi-folder mode the caller adds the placeholders once, after every load.
            if (!ckbMultiFolder.Checked)
            {
                AddTempNode();
            }

            if (tree.Nodes.Count > 0)
            {
                btnExpandFields.Enabled = true;
            }

            LiberaImport();
            btnImportStream.Text = I18n.TXT("@Adapt_btnImportStream");
            btnImportStream.Enabled = false;
            trackBar.Enabled = true;
            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// Gives each field node that has no children one placeholder child, so it shows an expand
        /// box. Fields that already have children are skipped, so repeated calls add no duplicates.
        /// </summary>
        private void AddTempNode()
        {
            foreach (TreeNode item in tree.Nodes)
            {
                foreach (TreeNode subItem in item.Nodes)
                {
                    foreach (TreeNode subsubItem in subItem.Nodes)
                    {
                        if (subsubItem.Nodes.Count == 0)
                            subsubItem.Nodes.Add(_charTemp);
                    }
                }
            }
        }



        /// <summary>
        /// First repairs missing grower, farm or field references so every field can be placed. It
        /// then adds grower, farm and field nodes, each level sorted by name or description. Nodes
        /// are looked up by their text key, so a second grower with the same name gets a new node,
        /// but its farms are added under the first one.
        /// </summary>
        private void PreencheNodes(ApplicationDataModel dataModel)
        {
            // These checks read _dataModel. In every ImportStream_Click path, CarregaStream has
            // just set it to the same model that is passed in.
            var hasNullLogs = _dataModel.Documents.LoggedData.Where(log => log.FieldId == null | log.GrowerId == null | log.FarmId == null);
            if (hasNullLogs?.Count() > 0)
            {
                CreateMissingCFFInLoggedData();
            }
            var hasNullFields = _dataModel.Catalog.Fields.Where(field => field.GrowerId == null | field.FarmId == null);
            if (hasNullFields?.Count() > 0)
            {
                CreateMissingCFInFieldsData();
            }

            int idF = -1;
            List<Grower> lgrower = _catalog.Growers.OrderBy(x => x.Name).ToList();
            foreach (Grower grower in lgrower)
            {
                idF++;
                // Missing names get the translated default, so node keys and labels are never
                // null.
                if (grower.Name == null)
                    grower.Name = I18n.TXT("@Adapt_CLIENTE");
                tree.Nodes.Add(grower.Name, grower.Name);
                List<Farm> lfarm = _catalog.Farms.Where(x => x.GrowerId == grower.Id.ReferenceId)
                                                             .OrderBy(x => x.Description).ToList();
                for (int ff = 0; ff < lfarm.Count; ff++)
                {
                    idF++;
                    Farm farm = lfarm[ff];
                    if (farm.Description == null)
                        farm.Description = I18n.TXT("@Adapt_FAZENDA");
                    tree.Nodes[grower.Name].Nodes.Add(farm.Description, farm.Description);
                    tree.Nodes[grower.Name].Expand();
                    List<Field> lfield = _catalog.Fields.Where(x => x.FarmId == farm.Id.ReferenceId)
                                                               .OrderBy(x => x.Description).ToList();
                    for (int ft = 0; ft < lfield.Count; ft++)
                    {
                        idF++;
                        Field field = lfield[ft];

                        // Field nodes and IDS records are created only while ckbTotal is
                        // unchecked; the designer creates it hidden and unchecked.
                        if (!ckbTotal.Checked)
                        {
                            if (field.Description == null)
                                field.Description = I18n.TXT("@Adapt_TALHAO");
                            TreeNode cFiels = tree.Nodes[grower.Name].Nodes[farm.Description].Nodes.Add(field.Description, field.Description);
                            tree.Nodes[grower.Name].Nodes[farm.Description].Expand();
                            IDS nCard = new IDS(grower.Name, grower.Id.ReferenceId, farm.Description,
                                                farm.Id.ReferenceId, field.Description, field.Id.ReferenceId);
                            nCard.dataModel = dataModel;
                            cFiels.Tag = nCard;
                            _CardContents.Add(nCard);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Works in two passes: farms with no fields are removed first, then growers left with no
        /// farms. Nodes are collected before removal because a collection cannot change while it is
        /// being enumerated.
        /// </summary>
        private void LimpaNodesVazios(TreeView tree)
        {
            List<TreeNode> treeToExclude = new List<TreeNode>();

            foreach (TreeNode item in tree.Nodes)
            {
                foreach (TreeNode subItem in item.Nodes)
                {
                    if (subItem.Nodes.Count == 0)
                        treeToExclude.Add(subItem);
                }
            }
            foreach (TreeNode item in treeToExclude)
            {
                item.Remove();
            }

            treeToExclude = new List<TreeNode>();
            foreach (TreeNode item in tree.Nodes)
            {
                if (item.Nodes.Count == 0)
                    treeToExclude.Add(item);
            }
            foreach (TreeNode item in treeToExclude)
            {
                item.Remove();
            }
        }

        /// <summary>
        /// Runs on the worker. For each checked item node, it extracts through the IDS tagged on
        /// the parent field node and then unchecks the item. The item turns blue on success or red
        /// when nothing was written, and red also raises _anyEmpty for the summary. Because items
        /// are unchecked, a second run does not export them again.
        /// </summary>
        private void ProcessaItensSelecionados()
        {
            foreach (TreeNode item in tree.Nodes)
            {
                foreach (TreeNode subItem in item.Nodes)
                {
                    foreach (TreeNode subsubItem in subItem.Nodes)
                    {
                        foreach (TreeNode nodeItem in subsubItem.Nodes)
                        {
                            if (nodeItem.Checked)
                            {
                                if (ExtraiDados((IDS)subsubItem.Tag, nodeItem.Text))
                                {
                                    tree.Invoke((Action)(() => nodeItem.Checked = false));
                                    tree.Invoke((Action)(() => nodeItem.ForeColor = Color.Blue));
                                }
                                else
                                {
                                    _anyEmpty = true;
                                    tree.Invoke((Action)(() => nodeItem.Checked = false));
                                    tree.Invoke((Action)(() => nodeItem.ForeColor = Color.Red));
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// After a Convert run, clears every remaining check through Invoke so the next selection
        /// starts empty.
        /// </summary>
        private void UncheckNodes()
        {
            foreach (TreeNode item in tree.Nodes)
            {
                foreach (TreeNode subItem in item.Nodes)
                {
                    foreach (TreeNode subsubItem in subItem.Nodes)
                    {
                        foreach (TreeNode nodeItem in subsubItem.Nodes)
                        {
                            if (nodeItem.Checked)
                            {
                                tree.Invoke((Action)(() => nodeItem.Checked = false));
                            }
                        }
                    }
                }
            }
        }

        private void cbPerfil_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // Choosing another profile in single mode clears the loaded card, and the list button
            // then loads the new profile.
            if (!ckbMultiFolder.Checked)
            {
                DeleteCardContentsFromMemory();
            }
            btnImportStream.Enabled = true;
        }

        /// <summary>
        /// Checks every item whose label starts with the chosen text or with '(' plus that text, so
        /// operation and flag labels in the '(category) ...' form are matched. These are checks set
        /// by code, so tree_AfterCheck does not cascade them, but it still runs LiberaImport.
        /// </summary>
        private void SelectNodesbyType(string selected)
        {
            foreach (TreeNode item in tree.Nodes)
            {
                foreach (TreeNode subItem in item.Nodes)
                {
                    foreach (TreeNode subsubItem in subItem.Nodes)
                    {
                        foreach (TreeNode nodeItem in subsubItem.Nodes)
                        {
                            if (nodeItem.Text.StartsWith(selected) | nodeItem.Text.StartsWith("(" + selected))
                            {
                                tree.Invoke((Action)(() => nodeItem.Checked = true));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resetting to -1 lets the same category be chosen again. The reset raises this event once
        /// more, and that second call is ignored because the index is -1.
        /// </summary>
        private void cbSelect_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cbSelect.SelectedIndex != -1)
            {
                SelectNodesbyType(cbSelect.SelectedItem.ToString());
                cbSelect.SelectedIndex = -1;
            }
        }

        /// <summary>
        /// Clears the model, catalog, IDS list and tree together so no node can point at a
        /// discarded model, then asks for a garbage collection to release the large card data.
        /// </summary>
        private void DeleteCardContentsFromMemory()
        {
            _dataModel = null;
            _catalog = null;
            _CardContents = new List<IDS>();
            tree.Nodes.Clear();
            GC.Collect();
        }
        #endregion [##### FUNÇÕES DIVERSAS #####]
        #region [##### EXTRAÇÃO DE DADOS #####]
        // Verify File or Folder existence
        private bool IsJDFolder(string selectedFolder, out string outputFormat)
        {
            // Recognises the layout only from how the path ends, without looking inside; e.g. a
            // folder ending in 'RCD' is reported as GS2_2600. An unrecognised path returns false
            // with an empty layout.
            bool isValid = false;
            outputFormat = string.Empty;
            if (selectedFolder.EndsWith("GS3_2630"))
            {
                isValid = true;
                outputFormat = "GS3_2630";
            }
            else if (selectedFolder.EndsWith("JD-Data"))
            {
                isValid = true;
                outputFormat = "JD-Data";
            }
            else if (selectedFolder.EndsWith("RCD"))
            {
                isValid = true;
                outputFormat = "GS2_2600";
            }
            else if (selectedFolder.EndsWith("GS2_1800"))
            {
                isValid = true;
                outputFormat = "GS2_1800";
            }
            else if (selectedFolder.EndsWith("Command_Center"))
            {
                isValid = true;
                outputFormat = "Command_Center";
            }
            return isValid;

        }

        private void CarregaPlugins()
        {
            // A new factory is built from the plugin folder on each call. If _tipoGS matches none
            // of the names below, _deerePlugin keeps whatever plugin it held before.
            _pluginFactory = new PluginFactory(_pathPlugins);
            if (_tipoGS == "GS3_2630")
            {
                _deerePlugin = _pluginFactory.GetPlugin("GS3_2630");
            }
            else if (_tipoGS == "JD-Data")
            {
                _deerePlugin = _pluginFactory.GetPlugin("GS4_4600Plugin");
            }
            else if (_tipoGS == "GS2_2600")
            {
                _deerePlugin = _pluginFactory.GetPlugin("GS2_2600");
            }
            else if (_tipoGS == "GS2_1800")
            {
                _deerePlugin = _pluginFactory.GetPlugin("GS2_1800");
            }
            else if (_tipoGS == "Command_Center")
            {
                _deerePlugin = _pluginFactory.GetPlugin("GS2_CommandCenter");
            }
            _deerePlugin.Initialize("<PLUGIN_ACTIVATION_KEY>");
        }

        // Open a GS3_2360 FDM's folder (from cbPerfil) and set _dataModel
        private ApplicationDataModel CarregaStream(int posDoc)
        {
            // Pasta
            string filePathString = string.Empty;
            // Cuts the layout folder name off to get the card root the plugin reads. For example,
            // 'X:\GS3_2630' loses 8 characters and becomes 'X:\'; RCD loses 3 and Command_Center
            // 14. JD-Data is handled inside the try, where it is replaced by its parent folder.
            if (selectedFolder.EndsWith("GS3_2630"))
            {
                filePathString = selectedFolder.Remove(selectedFolder.Length - 8);
            }
            else if (selectedFolder.EndsWith("JD-Data"))
            {
                filePathString = selectedFolder;
            }
            else if (selectedFolder.EndsWith("GS2_2600"))
            {
                filePathString = selectedFolder;
            }
            else if (selectedFolder.EndsWith("RCD"))
            {
                filePathString = selectedFolder.Remove(selectedFolder.Length - 3);
            }
            else if (selectedFolder.EndsWith("GS2_1800"))
            {
                filePathString = selectedFolder.Remove(selectedFolder.Length - 8);
            }
            else if (selectedFolder.EndsWith("Command_Center"))
            {
                filePathString = selectedFolder.Remove(selectedFolder.Length - 14);
            }

            try
            {
                string pathAux = filePathString;
                if (selectedFolder.EndsWith("JD-Data"))
                {
                    DirectoryInfo dirInfo = new DirectoryInfo(filePathString.Replace('\\', Path.DirectorySeparatorChar));
                    filePathString = dirInfo.Parent.FullName;
                }
                // verifique se a pasta é suportada
                if (!_deerePlugin.IsDataCardSupported(filePathString))
                {
                    MessageBox.Show(I18n.TXT("@Adapt_ERRO_STREAM"), I18n.TXT("@Adapt_ERRO"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return null;
                }
                // Carregue todos os dados as isoblines na pasta de JDinfo
                _dataModel = _deerePlugin.Import(filePathString).ElementAt(posDoc);
                if (pathAux != filePathString)
                    filePathString = pathAux;
            }
            catch (XmlException ex)
            {
                // On an XML parse error the user may choose a repair: Fix_Corrupted_GS3 searches
                // the path in txtCaminho for bad files and deletes their folders, and the load is
                // retried. The retry sets _dataModel itself, and the code below continues from
                // there.
                bool fixedFiles = false;
                if (MessageBox.Show(I18n.TXT("@Adapt_ERRO_CORRUPT"), I18n.TXT("@Adapt_APPNAME"), MessageBoxButtons.YesNo, MessageBoxIcon.Error) == DialogResult.Yes)
                {
                    List<string> corruptedFiles = Fix_Corrupted_GS3.SearchCorruptedFdlFiles(txtCaminho.Text);
                    if (corruptedFiles.Count > 0)
                    {
                        fixedFiles = true;
                        Fix_Corrupted_GS3.DeleteFoldersWithFiles(corruptedFiles);
                        MessageBox.Show(corruptedFiles.Count.ToString() + " " + I18n.TXT("@Adapt_ERRO_CORRUPT2"), I18n.TXT("@Adapt_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                        CarregaStream(posDoc);
                    }
                }
                if (!fixedFiles)
                {
                    MessageBox.Show(I18n.TXT("@Adapt_ERRO_STREAM") + "\n\n" + ex.Message, I18n.TXT("@Adapt_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return null;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(I18n.TXT("@Adapt_ERRO_STREAM") + "\n\n" + ex.Message, I18n.TXT("@Adapt_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return null;
            }

            // Se plugin não foi capaz de carregar dataModel, saia.
            if (_dataModel == null)
            {
                MessageBox.Show(I18n.TXT("@Adapt_ERRO_STREAM"), I18n.TXT("@Adapt_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return null;
            }
            // otherwise, recupere a dataModel a catalog
            _catalog = _dataModel.Catalog;


            return _dataModel;
        }


        // Main Import function
        private void Importa()
        {
            // Resets the counters, makes sure the export folder exists, clears earlier JSON output
            // in JSON mode, picks the rate attribute names by language and processes the checked
            // items. Any exception, including the licensing one, ends in a single message box.
            try
            {
                // Check license
                if (!authorized)
                {
                    // Thrown when the JD-IMP feature failed validation in the constructor, so the
                    // user sees the licensing message instead of any export.
                    throw LicenseProvider.exception;
                }

                if (_worker.CancellationPending)
                {
                    _e.Cancel = true;
                    return;
                }
                _anyEmpty = false;
                _qtPontosImportados = 0;
                _qtPontosTotal = 0;
                if (!Directory.Exists(_pathExport))
                {
                    try
                    {
                        Directory.CreateDirectory(_pathExport);
                    }
                    catch
                    {
                        MessageBox.Show(I18n.TXT("@Adapt_ERRO_FOLDER") + ":\n\n" + _pathExport, I18n.TXT("@Adapt_ERRO"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                }
                if (Program.outputFormat == "JSON")
                {
                    ApagaLogsJSon();
                }
                if (lang == "pt")
                {
                    RATEACTUAL_ATT = "vrTX_Aplicada";
                    RATETARGET_ATT = "vrTX_Alvo";
                }
                else if (lang == "en")
                {
                    RATEACTUAL_ATT = "vrRate_Actual";
                    RATETARGET_ATT = "vrRate_Target";
                }
                else if (lang == "es")
                {
                    RATEACTUAL_ATT = "vrTS_Aplicada";
                    RATETARGET_ATT = "vrTS_Ideal";
                }
                ProcessaItensSelecionados();
                // Message boxes here are shown from the worker thread.
                if (qtPtsInvalidos > 0)
                    MessageBox.Show(qtPtsInvalidos.ToString() + " " + I18n.TXT("@Adapt_PONTOS_INVALIDOS"), I18n.TXT("@Adapt_ATENCAO"), MessageBoxButtons.OK, MessageBoxIcon.Warning);

                if (_anyEmpty)
                    MessageBox.Show(I18n.TXT("@Adapt_lbStatus_Vazio"), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);

                if (_soConverte)
                {
                    // After a Convert run, the open-folder prompt is skipped only when the last
                    // item was an operation and no points were imported.
                    if (_tipoItem != "OP" | _qtPontosImportados > 0)
                        if (MessageBox.Show(I18n.TXT("@Adapt_lbStatus_Convertidos"), I18n.TXT("@Adapt_SUCESSO"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            Process.Start(_pathExport);
                        }
                    UncheckNodes();
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Gives every logged-data record a grower, farm and field. A missing reference is filled
        /// with a shared 'NoName' entry, found by name and parent or created with a fresh UUID, so
        /// orphaned logs share one placeholder per parent. A reference that is present is looked
        /// up, and a found farm or field that lacks its parent link gets this log's grower or farm.
        /// </summary>
        private void CreateMissingCFFInLoggedData()
        { //Sets GrowerId, FarmId and FieldId references from scratch
            var logs = new List<LoggedData>();
            foreach (var log in _dataModel.Documents.LoggedData)
            {
                Grower grower = null;

                if (log.GrowerId == null)
                {
                    grower = _catalog.Growers.Find(x => x.Name == "NoName");
                    if (grower == null)
                    {
                        grower = new Grower
                        {
                            Name = "NoName"
                        };
                        var uniqueId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        grower.Id.UniqueIds.Add(uniqueId);
                        _catalog.Growers.Add(grower);
                    }
                    log.GrowerId = grower.Id.ReferenceId;
                }
                else //Ignore nulls
                    grower = _catalog.Growers.Find(x => x.Id.ReferenceId == log.GrowerId);

                Farm farm = null;

                if (log.FarmId == null)
                {
                    // The farm search uses the grower resolved above. That grower must exist, or
                    // this lookup cannot run.
                    farm = _catalog.Farms.Find(x => x.Description == "NoName" && x.GrowerId == grower.Id.ReferenceId);
                    if (farm == null)
                    {
                        farm = new Farm
                        {
                            Description = "NoName",
                            GrowerId = grower.Id.ReferenceId
                        };
                        var uniqueId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        farm.Id.UniqueIds.Add(uniqueId);
                        _catalog.Farms.Add(farm);
                    }
                    farm.GrowerId = grower.Id.ReferenceId;
                    log.FarmId = farm.Id.ReferenceId;
                }
                else //Ignore nulls
                {
                    farm = _catalog.Farms.Find(x => x.Id.ReferenceId == log.FarmId);
                    if (farm.GrowerId == null)
                    {
                        farm.GrowerId = grower.Id.ReferenceId;
                    }
                }


                Field field = null;

                if (log.FieldId == null)
                {
                    field = _catalog.Fields.Find(x => x.Description == "NoName" && x.FarmId == farm.Id.ReferenceId && x.GrowerId == grower.Id.ReferenceId);
                    if (field == null)
                    {
                        // A new field takes the log's FarmId and GrowerId, which are both set by
                        // this point.
                        field = new Field
                        {
                            Description = "NoName",
                            FarmId = log.FarmId,
                            GrowerId = log.GrowerId
                        };
                        var uniqueId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        field.Id.UniqueIds.Add(uniqueId);
                        _catalog.Fields.Add(field);
                    }

                    field.GrowerId = grower.Id.ReferenceId;
                    field.FarmId = farm.Id.ReferenceId;
                    log.FieldId = field.Id.ReferenceId;

                }
                else //Ignore nulls
                {
                    field = _catalog.Fields.Find(x => x.Id.ReferenceId == log.FieldId);
                    if (field.GrowerId == null)
                    {
                        field.GrowerId = grower.Id.ReferenceId;
                    }
                    if (field.FarmId == null)
                    {
                        field.FarmId = farm.Id.ReferenceId;
                    }
                }

                logs.Add(log);
            }
            // Reassigns LoggedData to a list of the same log objects, now with their references
            // filled in.
            _dataModel.Documents.LoggedData = logs.AsEnumerable();
        }
        /// <summary>
        /// Applies the same repair to catalog fields that lack a grower or a farm. Only those two
        /// links are filled, and the 'NoName' grower and farm shared with the log repair are
        /// reused.
        /// </summary>
        private void CreateMissingCFInFieldsData()
        { //Sets GrowerId and FarmId references from scratch
            foreach (var field in _dataModel.Catalog.Fields.Where(x => !x.FarmId.HasValue || !x.GrowerId.HasValue))
            {
                Grower grower = null;

                if (field.GrowerId == null)
                {
                    grower = _catalog.Growers.Find(x => x.Name == "NoName");
                    if (grower == null)
                    {
                        grower = new Grower
                        {
                            Name = "NoName"
                        };
                        var uniqueId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        grower.Id.UniqueIds.Add(uniqueId);
                        _catalog.Growers.Add(grower);
                    }
                    field.GrowerId = grower.Id.ReferenceId;
                }
                else //Ignore nulls
                    grower = _catalog.Growers.Find(x => x.Id.ReferenceId == field.GrowerId);

                Farm farm = null;

                if (field.FarmId == null)
                {
                    farm = _catalog.Farms.Find(x => x.Description == "NoName" && x.GrowerId == grower.Id.ReferenceId);
                    if (farm == null)
                    {
                        farm = new Farm
                        {
                            Description = "NoName",
                            GrowerId = grower.Id.ReferenceId
                        };
                        var uniqueId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        farm.Id.UniqueIds.Add(uniqueId);
                        _catalog.Farms.Add(farm);
                    }
                    farm.GrowerId = grower.Id.ReferenceId;
                    field.FarmId = farm.Id.ReferenceId;
                }
                else //Ignore nulls
                {
                    farm = _catalog.Farms.Find(x => x.Id.ReferenceId == field.FarmId);
                    if (farm.GrowerId == null)
                    {
                        farm.GrowerId = grower.Id.ReferenceId;
                    }
                }
            }
        }

        // Import ADAPT pontos a partir do cardContent de LoggedData/OperationData/WorkingData
        private bool ExtraiDados(IDS fieldContent, string item)
        {
            // Dispatches one tree item label to its extractor by testing, in order, operations,
            // boundary, guidance and flags. The first match returns; a label matching none returns
            // false. It also sets the CLIENTE, FAZENDA and TALHAO names used by the writers and,
            // when the IDS has its own model, makes that model current.
            bool result = false;
            if (fieldContent == null)
                return result;

            CLIENTE = fieldContent.CLIENTE_NOME;
            FAZENDA = fieldContent.FAZENDA_NOME;
            TALHAO = fieldContent.TALHAO_NOME;

            // The bar starts as a marquee while a file is read. Each writer then switches it to
            // blocks sized to its own item count.
            pbrImport.Invoke((Action)(() => pbrImport.Visible = true));
            pbrImport.Invoke((Action)(() => pbrImport.Style = ProgressBarStyle.Marquee));
            pbrImport.Invoke((Action)(() => pbrImport.MarqueeAnimationSpeed = 50));
            pbrImport.Invoke((Action)(() => pbrImport.Value = 0));
            lbStatus.Invoke((Action)(() => lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Extrair") + ": " + TALHAO + " - " + item + "..."));
            lbStatus.Invoke((Action)(() => lbStatus.Refresh()));

            if (fieldContent.dataModel != null)
            {
                _dataModel = fieldContent.dataModel;
                _catalog = fieldContent.dataModel.Catalog;
            }

            // checa se é Operação
            OperacaoCampo campo = fieldContent.OPERACOES.Find(x => x.NOME_TELA == item);
            if (campo != null)
            {
                result = ExtraiDadosOperacao(campo);
                GC.Collect();
                _tipoItem = "OP";
                return result;
            }

            // checa se é Boundary
            if (item == I18n.TXT("@Adapt_obj_Boundary"))
            {
                result = ExtraiBoundaries(fieldContent);
                GC.Collect();
                _tipoItem = "BND";
                return result;
            }

            // checa se é Guidance
            if (item.Contains(I18n.TXT("@Adapt_obj_AdaptiveCurve")) |
                item.Contains(I18n.TXT("@Adapt_obj_AbCurve")) |
                item.Contains(I18n.TXT("@Adapt_obj_AbLine")) |
                item.Contains(I18n.TXT("@Adapt_obj_Pivot")))
            {
                Trajetorias guidances = fieldContent.GUIDANCES.Find(x => x.NOME_TELA == item);
                if (guidances != null)
                {
                    result = ExtraiGuidances(guidances);
                    GC.Collect();
                    _tipoItem = "LIN";
                    return result;
                }
            }

            // checa se é Flag

            if (item.StartsWith("(" + I18n.TXT("@Adapt_obj_Flags") + ")"))
            {
                Flags LFlags = fieldContent.FLAGS.Find(x => x.NOME_TELA == item);
                if (LFlags != null)
                {
                    result = ExtraiFlags(LFlags);
                    GC.Collect();
                    return result;
                }
            }
            return result;
        }

        // Separa os tipos geográficos dos Boundaries para exportar como polígonos
        private bool ExtraiBoundaries(IDS fieldContent)
        {
            // Collects the boundary's exterior and interior rings, plus the rings of driven
            // headlands, as named polygons and writes them to one polygon shapefile. A cancel
            // returns false with nothing written.
            bool result = false;
            _LLinhas = new List<LINHAS>();

            // Getting coordinates
            AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.FieldBoundary limites = fieldContent.LIMITES;

            if (_worker.CancellationPending)
            {
                _e.Cancel = true;
                return result;
            }

            foreach (var poly in limites.SpatialData.Polygons)
            {
                if (_worker.CancellationPending)
                {
                    _e.Cancel = true;
                    return result;
                }

                var tableName = I18n.TXT("@Adapt_obj_BoundaryExt");
                // A boundary description, when present, names every exterior ring instead of the
                // translated default.
                if (!string.IsNullOrEmpty(limites.Description))
                {
                    tableName = limites.Description;
                }

                if (poly.ExteriorRing is not null)
                {
                    _LLinhas.Add(new LINHAS(poly.ExteriorRing.Points, null, tableName));
                }
                if (poly.InteriorRings != null)
                {
                    for (int i = 0; i < poly.InteriorRings.Count; i++)
                    {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return result;
                        }

                        var ix = poly.InteriorRings[i];

                        tableName = I18n.TXT("@Adapt_obj_BoundaryInt");
                        // Interior ring i uses InteriorBoundaryAttributes[i].Description when that
                        // entry exists and is not empty; e.g. ring 1 reads entry 1, and ring 3
                        // with only two entries gets the translated default.
                        if (limites.InteriorBoundaryAttributes.Count >= i + 1)
                        {
                            if (!string.IsNullOrEmpty(limites.InteriorBoundaryAttributes[i].Description))
                                tableName = limites.InteriorBoundaryAttributes[i].Description;
                        }
                        _LLinhas.Add(new LINHAS(ix.Points, null, tableName));
                    }
                }
            }
            if (limites.Headlands != null)
            {
                foreach (var headland in limites.Headlands)
                {
                    if (_worker.CancellationPending)
                    {
                        _e.Cancel = true;
                        return result;
                    }

                    // Only headlands whose runtime type is DrivenHeadland are exported; other
                    // headland types are skipped.
                    if (headland.GetType().Name == "DrivenHeadland") // closed boundary file
                    {
                        var temp = (DrivenHeadland)headland;
                        if (temp.SpatialData != null)
                        {
                            foreach (var poly in temp.SpatialData.Polygons)
                            {
                                if (_worker.CancellationPending)
                                {
                                    _e.Cancel = true;
                                    return result;
                                }
                                var tableName = I18n.TXT("@Adapt_obj_HeadlandExt");
                                if (!string.IsNullOrEmpty(limites.Description))
                                {
                                    tableName = limites.Description;
                                }
                                _LLinhas.Add(new LINHAS(poly.ExteriorRing.Points, null, tableName));
                                if (poly.InteriorRings != null)
                                {
                                    for (int i = 0; i < poly.InteriorRings.Count; i++)
                                    {
                                        if (_worker.CancellationPending)
                                        {
                                            _e.Cancel = true;
                                            return result;
                                        }

                                        var ix = poly.InteriorRings[i];
                                        tableName = I18n.TXT("@Adapt_obj_HeadlandInt");
                                        // Headland interior rings take their names from the
                                        // boundary's InteriorBoundaryAttributes, using the same
                                        // index rule as the boundary rings.
                                        if (limites.InteriorBoundaryAttributes.Count >= i + 1)
                                        {
                                            if (!string.IsNullOrEmpty(limites.InteriorBoundaryAttributes[i].Description))
                                                tableName = limites.InteriorBoundaryAttributes[i].Description;
                                        }
                                        _LLinhas.Add(new LINHAS(ix.Points, null, tableName));
                                    }
                                }
                            }

                        }
                    }
                }
            }

            // Write _LLinhas

            if (_LLinhas.Count > 0)
            {
                result = ToSHP_Linhas(_LLinhas, CLIENTE, FAZENDA, TALHAO, null, I18n.TXT("@Adapt_obj_Boundary"), FeatureType.Polygon);
            }
            return result;
        }

        // separa os tipos geográficos dos Guidances para exportar como linhas
        private bool ExtraiGuidances(Trajetorias guidances)
        {
            // Turns each pattern in the group into geometry: an AB line gives A and B, an AB curve
            // gives its last shape or every shape, an adaptive curve gives every shape, and a
            // pivot gives its centre point. Lines go into one line shapefile named after the item
            // label, and pivot centres go into a point shapefile. The result is true if either
            // file was saved.
            bool result = false;
            _LLinhas = new List<LINHAS>();
            var lPoint = new List<SpatialValue>();

            foreach (var gpId in guidances.GRUPO.GuidancePatternIds)
            {
                GuidancePattern gp = _catalog.GuidancePatterns.Find(x => x.Id.ReferenceId == gpId);
                // A pattern id missing from the catalog ends the method with false, and lines
                // built so far are not written.
                if (gp == null)
                    return result;
                if (guidances.TIPO == I18n.TXT("@Adapt_obj_AbLine"))
                {
                    AbLine myABLine = (AbLine)gp;
                    List<Point> LPoint = new List<Point>() { myABLine.A, myABLine.B };
                    _LLinhas.Add(new LINHAS(LPoint, null, guidances.NOME));
                }
                else if (guidances.TIPO == I18n.TXT("@Adapt_obj_AbCurve"))
                {
                    // The single-or-all question is asked the first time an AB curve is met, and
                    // the answer is reused for later curves.
                    if (!singleABSet)
                    {
                        if (MessageBox.Show(I18n.TXT("@SingleAB"), I18n.TXT("@Adapt_APPNAME"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                            _singleAB = true;
                        else
                            _singleAB = false;
                        singleABSet = true;
                    }
                    AbCurve myABCurve = (AbCurve)gp;
                    if (_singleAB)
                    {
                        // Single mode keeps only the last shape, e.g. Shape[2] when there are
                        // three.
                        _LLinhas.Add(new LINHAS(myABCurve.Shape[myABCurve.Shape.Count - 1].Points, null, guidances.NOME));
                    }
                    else
                    {
                        for (int i = 0; i < myABCurve.Shape.Count; i++)
                        {
                            var item = myABCurve.Shape[i];
                            if (i == 0) // essa tem que remover o ponto A pois os únicos pontos que interessam são o B e o C. 
                            {
                                _LLinhas.Add(new LINHAS(item.Points.Skip(1).ToList(), null, guidances.NOME));
                            }
                            else
                            {
                                _LLinhas.Add(new LINHAS(item.Points, null, guidances.NOME));
                            }
                        }
                    }
                }
                else if (guidances.TIPO == I18n.TXT("@Adapt_obj_AdaptiveCurve"))
                {
                    AbCurve myABCurve = (AbCurve)gp;
                    foreach (var item in myABCurve.Shape)
                    {
                        _LLinhas.Add(new LINHAS(item.Points, null, guidances.NOME));
                    }
                }
                else if (guidances.TIPO == I18n.TXT("@Adapt_obj_Pivot"))
                {
                    PivotGuidancePattern myPivot = (PivotGuidancePattern)gp;
                    double X = myPivot.Center.X;
                    double Y = myPivot.Center.Y;
                    double? Z = myPivot.Center.Z;
                    // X is longitude and Y latitude. The point has no attributes and the default
                    // timestamp, and null is passed as the date, so the pivot file name has no
                    // date.
                    SpatialValue pMid = new SpatialValue
                    {
                        productId = NomeAmigavel(guidances.NOME),
                        latitude = Y,
                        longitude = X,
                        elevation = Z,
                        atts = new List<MeterValue>(),
                        timeStamp = new DateTime()
                    };
                    lock (lPoint)
                    {
                        lPoint.Add(pMid);
                    }
                }
            }

            // GRAVA NO SHAPE AS LINHAS E, DOS PIVOTES, APENAS O CENTRO
            if (_LLinhas.Count > 0)
            {
                result = ToSHP_Linhas(_LLinhas, CLIENTE, FAZENDA, TALHAO, null, guidances.NOME_TELA, FeatureType.Line);
            }
            if (lPoint.Count > 0)
            {
                result |= ToSHP_Pontos(lPoint.ToArray(), CLIENTE, FAZENDA, TALHAO, I18n.TXT("@Adapt_obj_Pivot"), null);
            }
            return result;
        }

        // Separa os tipos geográficos de Flags para exportar como Pontos, Linhas e Polígonos
        private bool ExtraiFlags(Flags LFlags)
        {
            // Sorts flag shapes by geometry: multipoint members become points, multipolygon
            // exterior rings become polygons, and line strings become lines. Each kind goes to its
            // own shapefile, and the result is true if any of them was saved.
            bool result = false;
            LFINAL = new SpatialValue[0];
            var lPoint = new List<SpatialValue>();
            var l1Line = new List<LINHAS>();
            var l2Line = new List<LINHAS>();
            DateTime dtRPolygons = new();
            DateTime dtRLines = new();

            foreach (ShapeReferenceLayer recLog in LFlags.FLAGS)
            {
                foreach (ShapeLookup shapeLook in recLog.ShapeLookups)
                {
                    switch (shapeLook.Shape.Type)
                    {
                        case ShapeTypeEnum.MultiPoint:

                            foreach (Point pt in ((MultiPoint)shapeLook.Shape).Points)
                            {
                                _qtPontosImportados += 1;
                                var X = pt.X;
                                var Y = pt.Y;
                                var Z = pt.Z;
                                // The timestamp comes from the layer's first time scope, so
                                // TimeScopes needs at least one entry; a missing TimeStamp1
                                // becomes DateTime's default value.
                                var T = recLog.TimeScopes[0].TimeStamp1 == null ? new DateTime() : (DateTime)recLog.TimeScopes[0].TimeStamp1;
                                SpatialValue pMid = new SpatialValue
                                {
                                    productId = NomeAmigavel(LFlags.NOME),
                                    latitude = Y,
                                    longitude = X,
                                    elevation = Z,
                                    atts = new List<MeterValue>(),
                                    timeStamp = T
                                };
                                lock (lPoint)
                                {
                                    lPoint.Add(pMid);
                                }
                            }
                            break;
                        case ShapeTypeEnum.MultiPolygon:
                            foreach (Polygon pl in ((MultiPolygon)shapeLook.Shape).Polygons)
                            {
                                l1Line.Add(new LINHAS(pl.ExteriorRing.Points, null, NomeAmigavel(LFlags.NOME)));
                            }
                            // Polygons and lines keep the timestamp of the last layer that added
                            // one, while the points file uses the first point's timestamp.
                            dtRPolygons = recLog.TimeScopes[0].TimeStamp1 == null ? new DateTime() : (DateTime)recLog.TimeScopes[0].TimeStamp1; ;
                            break;
                        case ShapeTypeEnum.LineString:
                            LineString ln = (LineString)shapeLook.Shape;
                            l2Line.Add(new LINHAS(ln.Points, null, NomeAmigavel(LFlags.NOME)));
                            dtRLines = recLog.TimeScopes[0].TimeStamp1 == null ? new DateTime() : (DateTime)recLog.TimeScopes[0].TimeStamp1;
                            break;
                    }
                }
            }
            LFINAL = lPoint.ToArray();
            if (LFINAL.Length > 0)
            {
                result = ToSHP_Pontos(LFINAL, CLIENTE, FAZENDA, TALHAO,  I18n.TXT("@Adapt_obj_Flags"), LFINAL[0].timeStamp);
            }

            if (l1Line.Count > 0)
            {
                result |= ToSHP_Linhas(l1Line, CLIENTE, FAZENDA, TALHAO,  I18n.TXT("@Adapt_obj_Flags"), I18n.TXT("@FLAGS"), FeatureType.Polygon, dtRPolygons);
            }
            if (l2Line.Count > 0)
            {
                result |= ToSHP_Linhas(l2Line, CLIENTE, FAZENDA, TALHAO,  I18n.TXT("@Adapt_obj_Flags"), I18n.TXT("@FLAGS"), FeatureType.Line, dtRLines);
            }
            return result;
        }

        /// <summary>
        /// Collects the device element uses at every depth from 0 to MaxDepth. The implement width
        /// comes from the first use whose configuration gives a width: that width in metres times
        /// the number of uses at that depth, doubled at depth 3. For example, 12 sections of 0.5 m
        /// at depth 2 give 6 m; the same at depth 3 gives 12 m.
        /// </summary>
        private List<DeviceElementUse> ProcessImplementSections(OperationData operationData, Catalog catalog, out double impWidth)
        {
            bool nativeData = false;
            impWidth = 0;
            UnitOfMeasure uom = new() { Code = "m", Dimension = UnitOfMeasureDimensionEnum.Length, IsReferenceForDimension = false, Offset = 0, Scale = 0 };
            var allSections = new List<DeviceElementUse>();

            for (int i = 0; i <= operationData.MaxDepth; i++)
            {
                var sections = operationData.GetDeviceElementUses(i);
                var sectionCount = sections.Count();

                allSections.AddRange(sections);

                foreach (var section in sections)
                {
                    NumericRepresentationValue width = new NumericRepresentationValue();
                    // Single requires exactly one configuration whose id matches the use, and
                    // throws otherwise.
                    var config = catalog.DeviceElementConfigurations.Single(config => config.Id.ReferenceId == section.DeviceConfigurationId);
                    if (config is ImplementConfiguration)
                    {
                        width = (config as ImplementConfiguration).PhysicalWidth;
                    }
                    else if (config is SectionConfiguration)
                    {
                        width = (config as SectionConfiguration).SectionWidth;

                    }
                    if (!nativeData & width?.Value != null)
                    {
                        impWidth = width.Value.ConvertToUnit(uom.ToInternalUom()) * sectionCount;
                        if (i == 3)  // Aparentemente quando 3, significa dobro do valor usado (Valmet NV/GV) e uma borda de sobra
                            impWidth = impWidth * 2;
                        nativeData = true;
                    }
                }
            }
            return allSections;
        }

        private Dictionary<DeviceElementUse, List<WorkingData>> GetMetersBySection(List<DeviceElementUse> sections)
        {
            // Pairs each device element use with its working data list; a use that appears twice
            // in the input makes ToDictionary throw.
            return sections.ToDictionary(
                section => section,
                section => section.GetWorkingDatas().ToList());
        }
        #endregion [##### EXTRAÇÃO DE DADOS #####]

        #region [##### TRATAMENTO DE DADOS #####]
        private List<List<string>> TrataColunas(string[] colunas)
        {
            // Builds shapefile column names from attribute keys. It strips characters other than
            // letters, digits, '_' and '-', removes a 'vr' prefix (numeric column) or 'dt' prefix
            // (text column), cuts the name to 11 characters and numbers repeats. It returns name
            // and type pairs and records each original-to-short pair in _LColunas.
            List<string> result = new List<string>();
            List<List<string>> result2 = new List<List<string>>();
            string _fieldType = "double";
            for (int idCol = 0; idCol < colunas.Length; idCol++)
            {
                string NOMECOLUNA = Regex.Replace(colunas[idCol], "[^A-Za-z0-9_-]", "");
                if (NOMECOLUNA.Replace(" ", "").Length > 0)
                {
                    // Example: 'vrYieldMassWet' loses 'vr' and becomes 'YieldMassWet' (double),
                    // then 'YieldMassWe' after the cut. 'dtRecordingStatus' becomes 'RecordingSt'
                    // (string), the name ToSHP_Pontos turns into WorkStatus.
                    if (NOMECOLUNA.Length > 2 && NOMECOLUNA.StartsWith("vr"))
                    {
                        _fieldType = "double";
                        NOMECOLUNA = NOMECOLUNA.Substring(2);
                        if (NOMECOLUNA == "AppRateVolumeActual")
                        {
                            NOMECOLUNA = I18n.TXT("@Adapt_ATT_TAXA_APLI");
                        }
                        else if (NOMECOLUNA == "AppRateVolumeTarget")
                        {
                            NOMECOLUNA = I18n.TXT("@Adapt_ATT_TAXA_ALVO");
                        }
                    }
                    else if (NOMECOLUNA.Length > 2 && NOMECOLUNA.StartsWith("dt"))
                    {
                        _fieldType = "string";
                        NOMECOLUNA = NOMECOLUNA.Substring(2);
                    }
                    else
                    {
                        _fieldType = "string";
                    }
                    if (NOMECOLUNA.Length > 11)
                    {
                        NOMECOLUNA = NOMECOLUNA.Substring(0, 11);
                    }
                    // Repeats are counted among the original keys that contain the short name.
                    // Under 10, the last character is replaced by 1 plus the number of earlier
                    // results sharing the remaining prefix, so two 'YieldMassWe' give
                    // 'YieldMassW1' then 'YieldMassW2'. With 10 or more, two characters are
                    // replaced by a two-digit number, e.g. 'YieldMass01'.
                    string[] repeats = Array.FindAll(colunas, x => x.Contains(NOMECOLUNA));
                    if (repeats.Length > 1)
                    {
                        if (repeats.Length < 10)
                        {
                            var repetidos2 = Array.FindAll(result.ToArray(), x => x.StartsWith(NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 1)));
                            NOMECOLUNA = NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 1) + (repetidos2.Length + 1).ToString();
                        }
                        else
                        {
                            var repetidos2 = Array.FindAll(result.ToArray(), x => x.StartsWith(NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 2)));
                            NOMECOLUNA = NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 2) + (repetidos2.Length + 1).ToString("00");
                        }
                    }
                    var nColun = new Colunas()
                    {
                        Original = colunas[idCol],
                        Tratada = NOMECOLUNA
                    };
                    _LColunas.Add(nColun);
                    result.Add(NOMECOLUNA);

                    result2.Add(new List<string>() { NOMECOLUNA, _fieldType });
                }
            }
            return result2;
        }
        private string EncontraColuna(string nomeOri)
        {
            // Returns the short column name for an original key, or the key itself when
            // TrataColunas never saw it.
            string result = nomeOri;
            int idx = _LColunas.FindIndex(x => x.Original == nomeOri);
            if (idx > -1)
                result = _LColunas[idx].Tratada;

            return result;
        }
        private void ExportFullAttNames(List<MeterValue> atts)
        {
            FileStream ostrm;
            StreamWriter writer;

            ostrm = new FileStream(@"F:\ATTS.txt", FileMode.Create, FileAccess.Write);
            writer = new StreamWriter(ostrm, Encoding.Default);
            writer.WriteLine("NOME_ORIGINAL\\tNOME_CURTO\tUNIDADE");
            foreach (MeterValue item in atts)
            {
                if (item.key.Length >= 16)
                {
                    writer.WriteLine(item.key + "\t" + EncontraColuna(item.key) + "\t" + item.unit);
                }
                else
                {
                    writer.WriteLine(item.key + "\t" + "" + "\t" + EncontraColuna(item.key) + "\t" + item.unit);
                }
            }
            writer.Close();
        }
        private void ExportFullAttNames(SpatialValue[] lFINAL)
        {
            FileStream ostrm;
            StreamWriter writer;

            ostrm = new FileStream(@"F:\ATTS.txt", FileMode.Create, FileAccess.Write);
            writer = new StreamWriter(ostrm, Encoding.Default);

            writer.WriteLine("NOME_ORIGINAL\\tUNIDADE");
            foreach (MeterValue item in lFINAL[0].atts)
            {
                if (item.unit != null)
                {
                    if (item.key.Length >= 16)
                    {
                        writer.WriteLine(item.key + "\t" + item.unit);
                    }
                    else
                    {
                        writer.WriteLine(item.key + "\t" + "" + "\t" + item.unit);
                    }
                }
            }
            writer.Close();
        }
        #endregion [##### TRATAMENTO DE DADOS #####]

        #region [##### EXPORTAÇÃO DE DADOS #####]

        private void ToJson(SpatialValue[] spatialValues, string cLIENTE, string fAZENDA, string tALHAO, string nOME_OPERACAO, DateTime dATA, double lARG_IMPL)
        {
            // Writes one operation as a JSON file with a random name in the export folder and
            // appends its path to the transfer list. An empty array writes nothing, and
            // _qtPontosImportados is set to this operation's count.
            if (spatialValues != null)
                if (spatialValues.Length == 0)
                    return;

            _qtPontosImportados = spatialValues.Length;

            FieldOperation fieldOperation = new FieldOperation
            {
                CLIENT = cLIENTE,
                FARM = fAZENDA,
                FIELD = tALHAO,
                OP_DATE = dATA,
                OP_NAME = nOME_OPERACAO,
                IMPL_WIDTH = lARG_IMPL,
                SpatiaData = spatialValues
            };
            string filename = Path.Combine(_pathExport, Path.GetRandomFileName() + ".json");
            string json = JsonConvert.SerializeObject(fieldOperation);
            using (StreamWriter file = new StreamWriter(filename))
            {
                file.WriteLine(json);
            }

            GravaNomeJSon(filename);
        }

        private void GravaNomeJSon(string arq)
        {
            // Appends the path with no header line, unlike the shapefile list.
            FileStream ostrm;
            StreamWriter writer;
            ostrm = new FileStream(_arqGra, FileMode.Append, FileAccess.Write);
            writer = new StreamWriter(ostrm, Encoding.Default);

            writer.WriteLine(arq);
            writer.Close();
        }
        /// <summary>
        /// Clears earlier JSON outputs and the transfer list before a JSON run, so the list names
        /// only this run's files. A failure deleting a .json file reaches Importa's handler, while
        /// a failure deleting the list is ignored.
        /// </summary>
        internal static void ApagaLogsJSon()
        {
            string[] files = Directory.GetFiles(_pathExport, "*.json");
            foreach (string file in files)
            {
                File.Delete(file);
            }
            if (File.Exists(_arqGra))
            {
                try
                {
                    File.Delete(_arqGra);
                }
                catch { }
            }
        }

        private void GravaNomeSHP(string arq)
        {
            // Convert runs list nothing. A new list starts with the line '1' followed by one path
            // per line, so after two saves it holds '1' and then both paths.
            if (_soConverte)
                return;

            FileStream ostrm;
            StreamWriter writer;
            bool needHeader = false;

            if (!File.Exists(_arqGra))
            {
                needHeader = true;
            }
            ostrm = new FileStream(_arqGra, FileMode.Append, FileAccess.Write);
            writer = new StreamWriter(ostrm, Encoding.Default);

            if (needHeader)
            {
                writer.WriteLine("1");
            }
            writer.WriteLine(arq);
            writer.Close();
        }
        #endregion [##### EXPORTAÇÃO DE DADOS #####]

        #region [##### EXPORTAÇÃO SHAPEFILES #####]

        // Write Shapefile Pontos
        private bool ToSHP_Pontos(SpatialValue[] LITENS, string CLIENTE, string FAZENDA, string TALHAO, string OPERACAO, DateTime? DATA, bool CoverageEnabled = false)
        {
            // Writes one point shapefile with fixed columns for names, coordinates and timestamp,
            // plus one column per distinct attribute key, and one feature per SpatialValue. When
            // lines are enabled it also chains recording points into lines and writes them through
            // ToSHP_Linhas. LITENS must not be empty, because the product name is read from its
            // first entry.
            if (_worker.CancellationPending)
            {
                _e.Cancel = true;
                return false;
            }

            pbrImport.Invoke((Action)(() => pbrImport.Style = ProgressBarStyle.Blocks));
            pbrImport.Invoke((Action)(() => pbrImport.Minimum = 0));
            pbrImport.Invoke((Action)(() => pbrImport.Maximum = LITENS.Length));
            pbrImport.Invoke((Action)(() => pbrImport.Value = 0));

            _LLinhas = new List<LINHAS>();
            List<Point> ptLinha = new List<Point>();
            string PRODUTO = LITENS[0].productId;
            // The date uses the current culture's ToString with '/' and ':' removed, e.g.
            // 'dd/MM/yyyy HH:mm:ss' becomes 'ddMMyyyy HHmmss'.
            string stData = DATA == null ? "" : DATA.Value.ToString().Replace("/", "").Replace(":", "");

            // Nome do arquivo
            var filename = string.Empty;
            if (!string.IsNullOrEmpty(nomeDir))
            {
                filename += "_" + nomeDir + "_";
            }

            if (!string.IsNullOrEmpty(stData))
            {
                filename += "[" + stData + "]";
            }

            if (!string.IsNullOrEmpty(OPERACAO))
            {
                filename += "_" + OPERACAO.Replace("/", "-");
            }

            if (!string.IsNullOrEmpty(PRODUTO))
            {
                filename += "_" + PRODUTO.Replace("/", "-");
            }

            // The result looks like '[date]_Operation_Product_[Client]-[Farm]-[Field]_70% -
            // <points suffix>_(JD).shp', after dots are replaced and invalid characters removed.
            filename += "_[" + CLIENTE + "]-[" + FAZENDA + "]-[" + TALHAO + "]";
            filename += "_" + _percent.ToString() + "% - " + I18n.TXT("@Adapt_suf_PONTOS");
            filename += "_(JD)";
            filename = filename.Replace(".", _charReplace); // para múltiplas pastas, segregar o percentual
            filename = filename.Replace(@"/", "-"); // para evitar path inválido de linhas contendo pedaços de datas 
            filename = Teltano.IO.IO.RemoveInvalidFilenameChars(filename);
            filename += ".shp";
            filename = Path.Combine(_pathExport, filename);
            lbStatus.Invoke((Action)(() => lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + ":\n" + new FileInfo(filename).Name));
            lbStatus.Invoke((Action)(() => lbStatus.Refresh()));

            try // para detalhes de exceptions no envio das linhas estalar no SaveAs
            {
                FeatureSet fs = new FeatureSet(new Feature().FeatureType);
                fs.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                // Carregue os nomes dos campos na tabela de fs
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_CLIENTE"), typeof(string)));
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_FAZENDA"), typeof(string)));
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_TALHAO"), typeof(string)));
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_OPERACAO"), typeof(string))); //OPERAÇÃO
                if (!string.IsNullOrEmpty(PRODUTO))
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_PRODUTO"), typeof(string))); //PRODUTO

                fs.DataTable.Columns.Add(new DataColumn("Latitude", typeof(double)));
                fs.DataTable.Columns.Add(new DataColumn("Longitude", typeof(double)));
                fs.DataTable.Columns.Add(new DataColumn("Elevation", typeof(double)));
                fs.DataTable.Columns.Add(new DataColumn("Timestamp", typeof(string)));
                int colunas = 1;

                // SearchUnique yields the distinct attribute keys found across the points, and
                // TrataColunas turns them into columns. 'RecordingSt' gets a WorkStatus column
                // instead.
                var aux = Database.SearchUnique(LITENS.ToList());
                foreach (var item in TrataColunas(aux.ToArray()))
                {
                    string colName = item[0];
                    string colType = item[1];
                    if (_worker.CancellationPending)
                    {
                        _e.Cancel = true;
                        return false;
                    }
                    if (colName == "RecordingSt")
                    {
                        fs.DataTable.Columns.Add(new DataColumn("WorkStatus", typeof(string)));
                    }
                    else
                    {
                        if (colType == "double")
                        {
                            fs.DataTable.Columns.Add(new DataColumn(colName, typeof(double)));
                        }
                        else
                        {
                            fs.DataTable.Columns.Add(new DataColumn(colName, typeof(string)));
                        }
                    }
                }
                Point UltimaCoord = null;
                List<Teltano.FieldData.Point> LPoints = new();
                // Crie uma feature vazia na mesa partir da definição de métodos
                foreach (SpatialValue item in LITENS)
                {

                    if (_worker.CancellationPending)
                    {
                        _e.Cancel = true;
                        return false;
                    }
                    Point MPoint = new Point();
                    fs.CoordinateType = CoordinateType.Z;
                    // Use os pontos no AgData 
                    IPoint nPoint = new DotSpatial.Topology.Point(0, 0, 0);
                    nPoint.X = item.longitude;
                    nPoint.Y = item.latitude;
                    double Z = item.elevation == null ? 0 : item.elevation.Value;
                    nPoint.Z = Z;

                    IFeature newFeature = fs.AddFeature(nPoint);
                    LPoints.Add(new Teltano.FieldData.Point(nPoint.X, nPoint.Y, nPoint.Z));
                    MPoint.X = nPoint.X;
                    MPoint.Y = nPoint.Y;
                    MPoint.Z = nPoint.Z;

                    // Preencha os dados que não são espacial por campo na tabela DataRow
                    newFeature.DataRow[I18n.TXT("@Adapt_CLIENTE")] = CLIENTE;
                    newFeature.DataRow[I18n.TXT("@Adapt_FAZENDA")] = FAZENDA;
                    newFeature.DataRow[I18n.TXT("@Adapt_TALHAO")] = TALHAO;
                    newFeature.DataRow[I18n.TXT("@Adapt_OPERACAO")] = OPERACAO;
                    if (!string.IsNullOrEmpty(PRODUTO))
                        newFeature.DataRow[I18n.TXT("@Adapt_PRODUTO")] = PRODUTO;


                    newFeature.DataRow["Latitude"] = item.latitude;
                    newFeature.DataRow["Longitude"] = item.longitude;
                    newFeature.DataRow["Elevation"] = Z;

                    newFeature.DataRow["Timestamp"] = item.timeStamp.ToString();


                    colunas = 1;
                    foreach (MeterValue MV in item.atts)
                    {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return false;
                        }
                        string MK = MV.key;

                        // Recording status fills WorkStatus. With lines on, a point with unit
                        // '5003' extends the line when it lies within _distLiga of the previous
                        // one. A larger gap closes the line and starts an empty one, while the
                        // point still becomes the previous point. Trace with 2.5 m: A; B 1 m away
                        // → [A,B]; C 10 m away → [A,B] saved; D 1 m from C → [C,D].
                        if (MK == "dtRecordingStatus")
                        {
                            newFeature.DataRow["WorkStatus"] = MV.value;

                            if (ckbLinesSHP.Checked)
                                if (MV.unit == "5003")
                                {
                                    if (UltimaCoord != null)
                                    {
                                        if (Distancia(MPoint, UltimaCoord) < _distLiga)
                                        {
                                            if (ptLinha.Count == 0)
                                                ptLinha.Add(UltimaCoord);
                                            ptLinha.Add(MPoint);
                                        }
                                        else
                                        {
                                            _LLinhas.Add(new LINHAS(ptLinha, PRODUTO));
                                            ptLinha = new List<Point>();
                                        }
                                    }
                                    else
                                        ptLinha.Add(MPoint);
                                    UltimaCoord = MPoint;
                                }
                                else if (MV.unit == "5004")
                                {
                                    if (ptLinha.Count > 1)
                                    {
                                        ptLinha.Add(MPoint);
                                        _LLinhas.Add(new LINHAS(ptLinha, PRODUTO));
                                        ptLinha = new List<Point>();
                                    }
                                }
                        }
                        else
                        {
                            MK = EncontraColuna(MK);
                            // Values are stored under their short column name with the culture's
                            // decimal separator.
                            newFeature.DataRow[MK] = MV.value.Replace(".", _decimalSeparator);
                            colunas++;
                        }
                    }
                    pbrImport.Invoke((Action)(() => pbrImport.PerformStep()));
                }

                // _qtPontosImportados is overwritten with this file's feature count. A save
                // failure sets it to 0 and returns false.
                if (fs.Features.Count() > 0)
                {
                    _qtPontosImportados = fs.Features.Count();
                    string fullPath = Path.Combine(_pathExport, Path.GetFileName(filename));
                    try
                    {
                        // Overwrites an existing file of the same name. A save error leaves the
                        // file unlisted, counts no point and returns false.
                        fs.SaveAs(fullPath, true);
                        GravaNomeSHP(filename);
                        if (ckbCoverages.Checked & CoverageEnabled)
                        {
                            ToSHP_Coverages(LPoints, _impWidth, fs.DataTable, filename, "COVERAGES");
                        }
                    }
                    catch (Exception)
                    {
                        _qtPontosImportados = 0;
                        return false;
                    }
                }
                // The open line is added unless it is the very list added last. An empty or
                // one-point remainder can still be added here, and ToSHP_Linhas skips lists with
                // fewer than two points.
                if (_LLinhas.Count > 0)
                {
                    if (ptLinha != _LLinhas.Last().PONTOS)
                        _LLinhas.Add(new LINHAS(ptLinha, PRODUTO));
                    ToSHP_Linhas(_LLinhas, CLIENTE, FAZENDA, TALHAO, OPERACAO, I18n.TXT("@Adapt_suf_LINHAS"), FeatureType.Line, DATA);
                }
                // Reaching here returns true even when no feature was saved, so an empty point set
                // still counts as success.
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        // Escreve shp de Linhas
        private bool ToSHP_Linhas(List<LINHAS> linhas, string CLIENTE, string FAZENDA, string TALHAO, string OPERACAO, string sufixo, FeatureType tipo, DateTime? DATA = null)
        {
            // Writes one line or polygon shapefile from a list of LINHAS, skipping any entry with
            // fewer than two points. The list must not be empty, because the first entry decides
            // the attribute columns, the product in the name and whether the percentage is added.
            if (_worker.CancellationPending)
            {
                _e.Cancel = true;
                return false;
            }

            pbrImport.Invoke((Action)(() => pbrImport.Style = ProgressBarStyle.Blocks));
            pbrImport.Invoke((Action)(() => pbrImport.Minimum = 0));
            pbrImport.Invoke((Action)(() => pbrImport.Maximum = linhas.Count));
            pbrImport.Invoke((Action)(() => pbrImport.Value = 0));

            FeatureSet fsLinha = new FeatureSet(tipo);
            fsLinha.CoordinateType = CoordinateType.Regular;
            fsLinha.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
            if (linhas[0].NOME != null)
            {
                fsLinha.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_CLIENTE"), typeof(string)));
                fsLinha.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_FAZENDA"), typeof(string)));
                fsLinha.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_TALHAO"), typeof(string)));
                fsLinha.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_NOME"), typeof(string)));
            }
            string PRODUTO = linhas[0].PRODUTO;
            string stData = DATA == null ? "" : DATA.Value.ToString().Replace("/", "").Replace(":", "");

            var filename = string.Empty;
            if (!string.IsNullOrEmpty(nomeDir))
            {
                filename += "_" + nomeDir + "_";
            }

            if (!string.IsNullOrEmpty(stData))
            {
                filename += "[" + stData + "]";
            }

            if (!string.IsNullOrEmpty(OPERACAO))
            {
                filename += "_" + OPERACAO.Replace("/", "-");
            }

            if (!string.IsNullOrEmpty(PRODUTO))
            {
                filename += "_" + PRODUTO.Replace("/", "-");
            }
            // An underscore separates any prefix from the bracketed names. Unnamed sets add the
            // percentage before the suffix, e.g. '[C]-[F]-[T]_70% - <lines suffix>_(JD).shp'.
            if (!string.IsNullOrEmpty(filename))
            {
                filename += "_";
            }
            filename += "[" + CLIENTE + "]-[" + FAZENDA + "]-[" + TALHAO + "]";
            if (linhas[0].NOME == null)
            {
                filename += "_" + _percent.ToString() + "%";
            }
            filename += " - " + sufixo;
            filename += "_(JD)";
            filename = filename.Replace(".", _charReplace); // para múltiplas pastas, segragar o percentual
            filename = filename.Replace("/", "-"); // para evitar path inválido de linhas contendo pedaços de datas 
            filename = Teltano.IO.IO.RemoveInvalidFilenameChars(filename);
            filename += ".shp";
            filename = Path.Combine(_pathExport, filename);
            lbStatus.Invoke((Action)(() => lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + ":\n" + new FileInfo(filename).Name));
            lbStatus.Invoke((Action)(() => lbStatus.Refresh()));
            foreach (LINHAS LL in linhas)
            {
                if (_worker.CancellationPending)
                {
                    _e.Cancel = true;
                    return false;
                }
                CoordinateList LP = new CoordinateList();
                if (LL.PONTOS.Count >= 2)
                {
                    foreach (var pL in LL.PONTOS)
                    {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return false;
                        }
                        // Z is dropped because the set uses regular coordinates, unlike the points
                        // file.
                        LP.Add(new Coordinate(pL.X, pL.Y, 0), false);
                    }
                    if (LP.Count >= 2)
                    {
                        IFeature LNF = null;
                        if (tipo == FeatureType.Line)
                        {
                            LNF = fsLinha.AddFeature(new DotSpatial.Topology.LineString(LP));
                        }
                        else
                        {
                            LNF = fsLinha.AddFeature(new DotSpatial.Topology.Polygon(LP));
                        }
                        if (linhas[0].NOME != null)
                        {
                            LNF.DataRow[I18n.TXT("@Adapt_CLIENTE")] = CLIENTE;
                            LNF.DataRow[I18n.TXT("@Adapt_FAZENDA")] = FAZENDA;
                            LNF.DataRow[I18n.TXT("@Adapt_TALHAO")] = TALHAO;
                            LNF.DataRow[I18n.TXT("@Adapt_NOME")] = LL.NOME;
                        }
                    }
                }
                pbrImport.Invoke((Action)(() => pbrImport.PerformStep()));
            }

            try
            {
                // A failed save returns false and the file is not listed.
                fsLinha.SaveAs(filename, true);

                GravaNomeSHP(filename);
                lbStatus.Invoke((Action)(() => lbStatus.Text = I18n.TXT("@Adapt_SUCESSO")));
            }
            catch (Exception e)
            {
                e.ToString();
                return false;
            }
            return true;
        }

        private void ToSHP_Coverages(List<Teltano.FieldData.Point> PtsCov, double width, DataTable dataTable_Pts, string fileNamePts, string sufixo)
        {
            // Builds coverage polygons from the point path with ToCoverage. It saves them under
            // the points file name with the points suffix replaced by sufixo, and uses the points
            // DataTable as the attribute table. At 50 % or less the second width argument is
            // widened by a third, e.g. width 6 gives 6 and 8.
            if (_worker.CancellationPending)
            {
                _e.Cancel = true;
                return;
            }
            var filename = fileNamePts.Replace(I18n.TXT("@Adapt_suf_PONTOS"), sufixo);
            pbrImport.Invoke((Action)(() => pbrImport.Style = ProgressBarStyle.Blocks));
            pbrImport.Invoke((Action)(() => pbrImport.Minimum = 0));
            pbrImport.Invoke((Action)(() => pbrImport.Maximum = PtsCov.Count));
            pbrImport.Invoke((Action)(() => pbrImport.Value = 0));

            FeatureSet fsCover = new FeatureSet(FeatureType.Polygon);
            fsCover.CoordinateType = CoordinateType.Regular;
            fsCover.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;

            lbStatus.Invoke((Action)(() => lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + ":\n" + new FileInfo(filename).Name));
            lbStatus.Invoke((Action)(() => lbStatus.Refresh()));

            // With fewer than two points no polygons are built, but the file is still saved with
            // the points table.
            if (PtsCov.Count >= 2)
            {
                List<List<Teltano.FieldData.Point>> resultPolys = new List<List<Teltano.FieldData.Point>>();
                if (_percent > 50)
                {
                    resultPolys = (PtsCov.ToCoverage(width, width));
                }
                else
                {
                    resultPolys = (PtsCov.ToCoverage(width, width + width / 3));
                }
                foreach (var item in resultPolys)
                {
                    if (_worker.CancellationPending)
                    {
                        _e.Cancel = true;
                        return;
                    }
                    CoordinateList LP = new();
                    foreach (var pL in item)
                    {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return;
                        }
                        LP.Add(new Coordinate(pL.X, pL.Y, 0), false);
                    }
                    if (LP.Count >= 2)
                    {
                        fsCover.AddFeature(new DotSpatial.Topology.Polygon(LP));
                    }
                    pbrImport.Invoke((Action)(() => pbrImport.PerformStep()));
                }
            }

            fsCover.DataTable = dataTable_Pts;

            try
            {
                fsCover.SaveAs(filename, true);
                GravaNomeSHP(filename);

                lbStatus.Invoke((Action)(() => lbStatus.Text = I18n.TXT("@Adapt_SUCESSO")));
            }
            catch (Exception e)
            {
                e.ToString();
            }
        }
        internal void Yield2CSV(string OPERACAO, string PRODUTO, double yieldFim, double distFim, double area, double tonHa)
        {

            // Puts a block of labelled lines for the current field before the existing yield CSV
            // text, so the newest result comes first. Fields are joined with the culture's list
            // separator and numbers use N2, e.g. 1234.5 becomes '1,234.50' under en-US.
            string extract = CultureInfo.CurrentCulture.TextInfo.ListSeparator;
            string NL = System.Environment.NewLine;
            string ArqCSV = Path.Combine(_pathExport, I18n.TXT("@Adapt_RENDIMENTO") + ".csv");
            string antigo = string.Empty;
            string textNew = string.Empty;
            textNew += I18n.TXT("@Adapt_CLIENTE") + extract + CLIENTE + NL;
            textNew += I18n.TXT("@Adapt_FAZENDA") + extract + FAZENDA + NL;
            textNew += I18n.TXT("@Adapt_TALHAO") + extract + TALHAO + NL;
            textNew += I18n.TXT("@Adapt_OPERACAO") + extract + OPERACAO + NL;
            textNew += I18n.TXT("@Adapt_PRODUTO") + extract + PRODUTO + NL;
            textNew += I18n.TXT("@Adapt_RENDIMENTO_Distancia") + extract + distFim.ToString("N2", CultureInfo.CurrentCulture) + extract + "m" + NL;
            textNew += I18n.TXT("@Adapt_RENDIMENTO_Area") + extract + area.ToString("N2", CultureInfo.CurrentCulture) + extract + "ha" + NL;
            textNew += I18n.TXT("@Adapt_RENDIMENTO_Total") + extract + yieldFim.ToString("N2", CultureInfo.CurrentCulture) + extract + "kg" + NL;
            textNew += I18n.TXT("@Adapt_RENDIMENTO_TonHa") + extract + tonHa.ToString("N2", CultureInfo.CurrentCulture) + extract + "ton/ha" + NL;
            textNew += NL;
            try
            {
                if (File.Exists(ArqCSV))
                    antigo = File.ReadAllText(ArqCSV);
                File.WriteAllText(ArqCSV, textNew + antigo, Encoding.Default);
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }


        }
        public static void ExcluiPastasRecursivo(string folder)
        {
            // Deletes files and subfolders depth-first but leaves the folder itself. The first
            // error ends the walk without a message, so part of the tree can remain.
            try
            {
                foreach (string file in Directory.GetFiles(folder))
                {
                    File.Delete(file);
                }

                foreach (string subDir in Directory.GetDirectories(folder))
                {
                    ExcluiPastasRecursivo(subDir);
                    Directory.Delete(subDir);
                }
            }
            catch
            {
            }
        }
        // separa cada pasta que tem 'log' de pastas que não tem, para que possa importar
        // Aparentemente temos um LimitSize do Titan Repository Service que restringi o tamanho de importação de repositórios GPS4 (200MB)
        private void SplitDir(string dirOri, string dirDest)
        {
            // Copies each log subfolder into its own FDM_n\JD-Data\log under dirDest, with n
            // counting from 1. A name with three or four '_' parts, e.g. 'a_b_c_d', first copies
            // the folder named by the first three parts ('a_b_c') if it exists, then itself, so
            // both land in the same FDM_n. Split always returns at least one part, so every
            // subfolder is counted.
            int folders = 0;
            foreach (string dir in Directory.GetDirectories(dirOri))
            {
                string[] parameters = new DirectoryInfo(dir).Name.Split('_');
                if (parameters.Length > 0)
                {
                    folders += 1;
                    if (parameters.Length == 4 | parameters.Length == 3)
                    {
                        string companyId = parameters[0];
                        string productId = parameters[1];
                        string machineId = parameters[2];
                        string sourceLog = Path.Combine(dirDest, "FDM_" + folders.ToString(), @"JD-Data\log");
                        string orilogfolder = Path.Combine(dirOri, companyId + "_" + productId + "_" + machineId);
                        if (Directory.Exists(orilogfolder))
                            CopyDir(orilogfolder, sourceLog, false);
                        CopyDir(dir, sourceLog, false);
                    }
                    else
                    {
                        string sourceLog = Path.Combine(dirDest, "FDM_" + folders.ToString(), @"JD-Data\log");
                        CopyDir(dir, sourceLog, false);
                    }
                }
            }
        }

        // Copy all the files & Replicates directory structure
        // https://stackoverflow.com/questions/5170182/copy-folder-using-net
        private void CopyDir(string dirOri, string dirDest, bool subfolders)
        {

            // Copies dirOri into dirDest\<name>, recursing into subfolders only when asked. Files
            // are written through the short path of the target folder, existing files are kept,
            // and a file is skipped when the short path cannot be obtained.
            DirectoryInfo dir = new DirectoryInfo(dirOri);

            String targetDirectoryPathName = Path.Combine(dirDest, dir.Name);
            if (!Directory.Exists(targetDirectoryPathName))
                Directory.CreateDirectory(targetDirectoryPathName);

            if (subfolders)
            {
                foreach (string subDirectoryPathName in Directory.GetDirectories(dirOri))
                {
                    CopyDir(subDirectoryPathName, targetDirectoryPathName, true);
                }
            }
            foreach (string filePathName in Directory.GetFiles(dirOri))
            {
                var sb = new StringBuilder(300);
                int result = GetShortPathName(targetDirectoryPathName, sb, 300);
                if (result != 0)
                {
                    FileInfo archiveInfo = new FileInfo(filePathName);
                    string pathCompactNotationFile = Path.Combine(sb.ToString(), archiveInfo.Name);
                    if (!File.Exists(pathCompactNotationFile))
                        File.Copy(filePathName, pathCompactNotationFile);
                }
            }
        }

        // Calcula distancia entre dois pontos no SIG com parâmetros de linhas e pontos
        private double Distancia(Point p1, Point p2)
        {
            // Projects both points to UTM and returns the straight-line distance in metres, e.g. 3
            // m east and 4 m north give 5 m.
            Point u1 = p1.ToUtm();
            Point u2 = p2.ToUtm();
            double x1 = u1.X;
            double y1 = u1.Y;
            double x2 = u2.X;
            double y2 = u2.Y;
            var dist1 = Math.Pow(x2 - x1, 2);
            var dist2 = Math.Pow(y2 - y1, 2);
            return Math.Sqrt(dist2 + dist1);
        }
        #endregion [##### EXPORTAÇÃO SHAPEFILES #####]

        #region [##### FUNÇÕES AUXILIARES #####]

        public static string NomeAmigavel(string original)
        {
            // Maps raw ADAPT category and type names to translated display text and returns
            // unknown names unchanged. CropProtection shares the fertilizing text, and
            // ForageHarvesting shares the harvesting text.
            string result = original;
            if (original == "Boundary")
            {
                result = I18n.TXT("@Adapt_obj_Boundary");
            }
            else if (original == "AdaptiveCurve")
            {
                result = I18n.TXT("@Adapt_obj_AdaptiveCurve");
            }
            else if (original == "AbCurve")
            {
                result = I18n.TXT("@Adapt_obj_AbCurve");
            }
            else if (original == "AbLine")
            {
                result = I18n.TXT("@Adapt_obj_AbLine");
            }
            else if (original == "CenterPivot")
            {
                result = I18n.TXT("@Adapt_obj_Pivot");
            }
            else if (original == "Weeds")
            {
                result = I18n.TXT("@Adapt_obj_Weeds");
            }
            else if (original == "Rocks")
            {
                result = I18n.TXT("@Adapt_obj_Rocks");
            }
            else if (original == "Baling")
            {
                result = I18n.TXT("@Adapt_obj_Baling");
            }
            else if (original == "CropProtection")
            {
                result = I18n.TXT("@Adapt_obj_Fertilizing");
            }
            else if (original == "Fertilizing")
            {
                result = I18n.TXT("@Adapt_obj_Fertilizing");
            }
            else if (original == "ForageHarvesting")
            {
                result = I18n.TXT("@Adapt_obj_Harvesting");
            }
            else if (original == "Harvesting")
            {
                result = I18n.TXT("@Adapt_obj_Harvesting");
            }
            else if (original == "Irrigation")
            {
                result = I18n.TXT("@Adapt_obj_Irrigation");
            }
            else if (original == "Mowing")
            {
                result = I18n.TXT("@Adapt_obj_Mowing");
            }
            else if (original == "SowingAndPlanting")
            {
                result = I18n.TXT("@Adapt_obj_Planting");
            }
            else if (original == "Swathing")
            {
                result = I18n.TXT("@Adapt_obj_Swathing");
            }
            else if (original == "Tillage")
            {
                result = I18n.TXT("@Adapt_obj_Tillage");
            }
            else if (original == "Transport")
            {
                result = I18n.TXT("@Adapt_obj_Transport");
            }
            else if (original == "DataCollection")
            {
                result = I18n.TXT("@Adapt_obj_DataCollection");
            }
            else if (original == "Unknown")
            {
                result = I18n.TXT("@Adapt_obj_Unknown");
            }
            else if (original == "Wrapping")
            {
                result = I18n.TXT("@Adapt_obj_Wrapping");
            }
            return result;
        }

        private int ContaPontosCartao(ApplicationDataModel adaptDataModel, BackgroundWorker worker, DoWorkEventArgs e)
        {
            // Counts spatial records over every operation in a model by enumerating them all. A
            // cancel sets Cancel and returns 0 instead of a partial count.
            int result = 0;
            foreach (LoggedData loggedData in adaptDataModel.Documents.LoggedData)
            {
                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    return 0;
                }

                foreach (AgGateway.ADAPT.ApplicationDataModel.LoggedData.OperationData operationData in loggedData.OperationData)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return 0;
                    }
                    result = result + operationData.GetSpatialRecords().Count();
                }
            }
            return result;
        }
        #endregion [##### FUNÇÕES AUXILIARES #####]
    }
}
