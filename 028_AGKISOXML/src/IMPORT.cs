/*
 * Reads an ISOXML TASKDATA folder through the ADAPT ISOv4 plugin, shows its clients, farms and
 * fields in a checkable tree, and writes the checked items to the export folder as shapefiles or
 * JSON files. Picking a folder loads the plugin and the data model (CarregaPlugins,
 * CarregaStream), and PreencheNodes fills the tree and _CardContents with one IDS per field.
 * LiberaImport enables the buttons only when something is checked. Both buttons start the
 * BackgroundWorker, which runs Importa off the UI thread. Importa sends each checked node to
 * boundary, guidance or logged-operation extraction, and those end in ToSHP_Pontos, ToSHP_Linhas,
 * ToSHP_Coverages or ToJson. Extraction passes state through instance fields, so items are handled
 * one at a time, and worker-side UI changes go through Invoke.
 */
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.ApplicationDataModel.Common;
using AgGateway.ADAPT.ApplicationDataModel.Documents;
using AgGateway.ADAPT.ApplicationDataModel.Equipment;
using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using AgGateway.ADAPT.ApplicationDataModel.Logistics;
using AgGateway.ADAPT.ApplicationDataModel.Prescriptions;
using AgGateway.ADAPT.ApplicationDataModel.Products;
using AgGateway.ADAPT.ApplicationDataModel.Representations;
using AgGateway.ADAPT.ApplicationDataModel.Shapes;
using AgGateway.ADAPT.PluginManager;
using AgGateway.ADAPT.Representation.UnitSystem.ExtensionMethods;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using Teltano.FieldData;
using Teltano.ISOXML;
using Teltano.Licensing;
using Teltano.Utils;
using Ookii.Dialogs.WinForms;
using AGK_Translation_Loader;
using Newtonsoft.Json;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using Point = AgGateway.ADAPT.ApplicationDataModel.Shapes.Point;
using Polygon = AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon;
using LineString = AgGateway.ADAPT.ApplicationDataModel.Shapes.LineString;
using LinearRing = AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing;
using Field = AgGateway.ADAPT.ApplicationDataModel.Logistics.Field;

namespace AGK_ISOXML
{
    public partial class IMPORT : Form
    {
        /// <summary>
        /// Fixed install folders. PluginFactory in CarregaPlugins looks for the ISOv4 plugin under
        /// _pathPlugins.
        /// </summary>
        public static string _pathAgroCAD = @"C:\Teltano\AgroCAD";
        public static string _pathPlugins = @"C:\Teltano\AgroCAD\ADAPT\Plugins";
        /// <summary>
        /// Export folder for every generated file. The constructor switches to the alternative
        /// folder name when this one is absent, and Importa creates the folder if it is still
        /// missing.
        /// </summary>
        public static string _pathExport = @"C:\Teltano\AgroCAD\Data";
        /// <summary>
        /// List file of produced outputs. GravaNomeSHP and GravaNomeJSon append one full path per
        /// saved file. btnFolder_Click and ApagaLogsJSon delete it, so it holds only the files of
        /// the current work.
        /// </summary>
        public static string _arqGra = _pathExport + @"\ltransfer.txt";
        /// <summary>
        /// Share of logged points kept, in steps of 10 from 10 to 100, set by
        /// trackBar_ValueChanged. It is static, so every form instance shares it, and it also
        /// appears in point and line file names, e.g. "_50%".
        /// </summary>
        public static int _percent = 100;
        /// <summary>
        /// When non-empty, this text goes between underscores at the very start of every shapefile
        /// name built by ToSHP_Pontos and ToSHP_Linhas.
        /// </summary>
        public static string nomeDir = "";

        /// <summary>
        /// Model and catalog used by the extraction methods. CarregaStream sets them on load.
        /// ExtraiDados swaps in the model stored in the field's IDS before each item, so fields
        /// loaded from several folders still read their own catalog.
        /// </summary>
        private ApplicationDataModel _dataModel;
        private Catalog _catalog;
        /// <summary>
        /// Set by CarregaPlugins. It must exist before CarregaStream, which calls
        /// IsDataCardSupported and Import on it.
        /// </summary>
        private IPlugin _Plugin;

        /// <summary>
        /// "JSON" switches output to ToJson, trims the auto-select list to operation types and
        /// keeps Convert disabled. Any other value writes shapefiles.
        /// </summary>
        internal string _outputFormat = Program.outputFormat;
        public string selectedFolder = "";
        /// <summary>
        /// Becomes true once the folder dialog returns OK. LiberaImport never enables import while
        /// it is false.
        /// </summary>
        public bool FolderOK;
        /// <summary>
        /// Argument passed to RunWorkerAsync. bgw_DoWork only imports when it is "Importa", and
        /// btnStop_Click uses it to decide whether to show the interrupted status.
        /// </summary>
        public string calledFrom = "";

        /// <summary>
        /// Largest gap between consecutive in-work points that ToSHP_Pontos still joins into one
        /// line. txtDistLiga_Leave overwrites it from the text box.
        /// </summary>
        public double _distLiga = 2.5;

        /// <summary>
        /// Names of the field being extracted. ExtraiDados sets them, and file names, attribute
        /// rows and Yield2CSV read them.
        /// </summary>
        public string CLIENTE = "";
        public string FAZENDA = "";
        public string TALHAO = "";

        /// <summary>
        /// Sampling divisor, equal to 100 / _percent, so 50 % gives 2 and 10 % gives 10. Only
        /// trackBar_ValueChanged sets it. At the default 100 % the sampling test is skipped, so the
        /// unset value is never used.
        /// </summary>
        public double _fator;
        internal string MACHINE_ATT = "MACHINE";
        /// <summary>
        /// Attribute names that rate keys are renamed to. Importa picks them from the UI language:
        /// pt, en and es each have a pair, and any other language leaves them empty.
        /// </summary>
        internal string RATETARGET_ATT = "";
        internal string RATEACTUAL_ATT = "";
        /// <summary>
        /// Replaces every '.' in generated file names before ".shp" is appended. Being empty, it
        /// deletes dots, so a name part "2.5" becomes "25".
        /// </summary>
        internal static string _charReplace = "";

        /// <summary>
        /// Counts kept points while records are read and is reset to 0 right after. ToJson and
        /// ToSHP_Pontos then set it to the number of points actually written, so the later "&gt; 0"
        /// test in ExtraiDadosOperacao means output exists.
        /// </summary>
        public int _qtPontosImportados = 0;

        /// <summary>
        /// Points dropped by the work-status filter in ExtraiDadosOperacao.
        /// </summary>
        public int _qtPontosIgnorados = 0;

        /// <summary>
        /// Reset to 0 by Importa at the start of each run.
        /// </summary>
        public int _qtPontosTotal = 0;

        /// <summary>
        /// Points with a zero latitude or longitude, plus each record that throws while being read.
        /// </summary>
        public int _qtPtsInvalidos = 0;

        public int qtPtsFiltrados = 0;

        /// <summary>
        /// Implement width in meters from the last processed operation. ToSHP_Pontos hands it to
        /// ToSHP_Coverages as the swath width.
        /// </summary>
        internal double _impWidth;

        /// <summary>
        /// Current culture's decimal separator. ToSHP_Pontos swaps it for the '.' in stored
        /// invariant values, so 1.5 becomes "1,5" under a comma culture.
        /// </summary>
        internal string _decimalSeparator = NumberFormatInfo.CurrentInfo.NumberDecimalSeparator;
        /// <summary>
        /// Used for every number-to-text conversion of measured values, so stored values always use
        /// '.' whatever the user's culture.
        /// </summary>
        internal CultureInfo _invariantCulture = CultureInfo.InvariantCulture;

        /// <summary>
        /// Text of the placeholder child that AddTempNode puts under field nodes that have no
        /// children.
        /// </summary>
        private string _charTemp = "$$$";
        public string _pathTemp = Path.Combine(Path.GetTempPath(), "AgroCAD");

        /// <summary>
        /// True for Convert and false for Import. When false, bgw_RunWorkerCompleted exits the
        /// process. When true, Importa offers to open the export folder and unchecks the nodes.
        /// </summary>
        private bool _soConverte = false;

        /// <summary>
        /// Set by ProcessaItensSelecionados when any checked item produced no output. Importa then
        /// shows one message for the whole run.
        /// </summary>
        internal bool _anyEmpty = false;

        /// <summary>
        /// Drive letter passed to Subst.UnmapDrive when the form closes and after an Import run.
        /// </summary>
        private char letra = 'A';

        /// <summary>
        /// "ISOXML" once a TASKDATA folder is found. ImportStream_Click only loads data for that
        /// value.
        /// </summary>
        private string _tipoGS = "";

        /// <summary>
        /// First two letters of the UI language. Importa uses them to choose the rate attribute
        /// names.
        /// </summary>
        private string lang = I18n.language.Substring(0, 2);

        private string secret = "LICENSE_SECRET";

        /// <summary>
        /// bgw_DoWork stores the worker and its event args here. This lets every extraction and
        /// writer method check CancellationPending and set Cancel without passing them down.
        /// </summary>
        private BackgroundWorker _worker;

        private DoWorkEventArgs _e;

        /// <summary>
        /// One IDS per field node, across all folders loaded since the last clear. LiberaImport
        /// treats an empty list as "nothing loaded".
        /// </summary>
        private List<IDS> _CardContents = new List<IDS>();

        /// <summary>
        /// Collects the points of every OperationData of one operation. ExtraiDadosOperacao resets
        /// it at the start.
        /// </summary>
        private SpatialValue[] LFINAL = new SpatialValue[0];

        private List<List<string>> _LDados = new List<List<string>>();

        /// <summary>
        /// Lines or rings waiting for ToSHP_Linhas. Each extraction method and ToSHP_Pontos
        /// replaces it before filling it, because the field is shared.
        /// </summary>
        private List<LINHAS> _LLinhas = new List<LINHAS>();

        /// <summary>
        /// Map from raw attribute keys to the shortened column names made by TrataColunas, read by
        /// EncontraColuna. It is appended on every TrataColunas call, so the first mapping recorded
        /// for a key is the one found.
        /// </summary>
        private List<Colunas> _LColunas = new List<Colunas>();

        /// <summary>
        /// A point list with an optional product and name. When the first LINHAS passed to
        /// ToSHP_Linhas has a non-null NOME, the file gets client, farm, field and name columns and
        /// no percentage in its name.
        /// </summary>
        private class LINHAS
        {
            public List<Point> PONTOS;

            public string PRODUTO;

            public string NOME;

            /// <summary>
            /// Used for work-status lines in ToSHP_Pontos. NOME stays null, so those line files
            /// carry no attribute columns.
            /// </summary>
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

        /// <summary>
        /// Payload of one field node, kept both in the node's Tag and in _CardContents. It keeps
        /// the model it was loaded from, so in multi-folder mode each field is extracted against
        /// its own catalog.
        /// </summary>
        private class IDS
        {
            public ApplicationDataModel dataModel;

            public int CLIENTE_ID;

            public string CLIENTE_NOME;

            public int FAZENDA_ID;

            public string FAZENDA_NOME;

            public int TALHAO_ID;

            public string TALHAO_NOME;

            public List<OperacaoCampo> OPERACOES;

            public FieldBoundary LIMITES;

            public List<Trajetorias> GUIDANCES;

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

        /// <summary>
        /// One logged operation on a field. ExtraiDados finds it by NOME_TELA, so NOME_TELA must
        /// equal the node text once any point-count suffix is removed.
        /// </summary>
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

            public int PONTOS;

            public OperacaoCampo(string op_name, string product, int? product_id, List<LoggedData> logs, int pontos)
            {
                OPERACAO = op_name;
                PRODUTO = product;
                PRODUTO_ID = product_id;
                // Display text is "(type) product", e.g. "(Harvesting) Soy".
                NOME_TELA = "(" + op_name + ") " + product;
                LOGS = logs;
                PONTOS = pontos;
            }

            public OperacaoCampo(
                string op_tipo,
                string op_name,
                string product,
                int? product_id,
                DateTime data,
                List<LoggedData> logs,
                List<OperationData> opdatas,
                int pontos
)
            {
                OPERACAO = op_tipo;
                NOME_OPERACAO = op_name;
                PRODUTO = product;
                PRODUTO_ID = product_id;
                // A placeholder or empty operation name is replaced by the type in NOME_OPERACAO,
                // which ToJson writes as OP_NAME. For type "Harvesting", name "" and product "Soy"
                // the text becomes "(Harvesting)  - Soy (date)".
                if (op_name == "TaskName" | op_name == "")
                {
                    NOME_TELA = "(" + op_tipo + ") " + op_name + " - " + product + " (" + data.ToString() + ")";
                    NOME_OPERACAO = op_tipo;
                }
                else if (!string.IsNullOrEmpty(product))
                {
                    // data.ToString() follows the current culture, so the same operation gets
                    // different display text, and so a different node text, on differently
                    // configured machines.
                    NOME_TELA = "(" + op_tipo + ") " + op_name + " - " + product + " (" + data.ToString() + ")";
                }
                else
                {
                    NOME_TELA = "(" + op_tipo + ") " + op_name + " (" + data.ToString() + ")";
                }
                DATA = data;
                LOGS = logs;
                LOPDATAS = opdatas;
                PONTOS = pontos;
            }
        }

        /// <summary>
        /// One guidance group as listed in the tree. TIPO holds the translated type label that
        /// ExtraiGuidances compares against. NOME_TELA, "(type) name", must match the node text
        /// exactly.
        /// </summary>
        private class Trajetorias
        {
            public string TIPO;

            public string NOME;

            public string NOME_TELA;

            public List<int> GuidancePatternIds;

            public GuidanceGroup GRUPO;

            public Trajetorias(string type, string name, int GuidancePatternId, GuidanceGroup group)
            {
                TIPO = type;
                NOME = name;
                NOME_TELA = "(" + type + ") " + name;
                // The list starts with the single pattern id given. ExtraiGuidances reads every id
                // in it.
                GuidancePatternIds = new List<int>()
        {
          GuidancePatternId
        };
                GRUPO = group;
            }
        }

        /// <summary>
        /// One column rename from TrataColunas: the raw attribute key and the shortened name used
        /// in the shapefile table.
        /// </summary>
        private struct Colunas
        {
            public string Original { get; set; }

            public string Tratada { get; set; }
        }

        /// <summary>
        /// Makes the process DPI aware and rescales the form font when Windows reports a DPI
        /// change, called through DefWndProc.
        /// </summary>
        private static class DPI_Per_Monitor
        {
            [DllImport("SHCore.dll", EntryPoint = "SetProcessDpiAwareness")]
            private static extern bool SetProcessDpiAwareness(PROCESS_DPI_AWARENESS awareness);

            [DllImport("user32.dll", EntryPoint = "SetProcessDPIAware", SetLastError = true)]
            private static extern bool SetProcessDPIAware();

            [DllImport("user32.dll", EntryPoint = "EnableNonClientDpiScaling", SetLastError = true)]
            public static extern bool EnableNonClientDpiScaling(IntPtr hWnd);

            public static float MeanDPIprimary = 96f;
            /// <summary>
            /// Guards isCurrentlyScaling so that a DPI change arriving while the callback runs is
            /// dropped instead of scaling twice.
            /// </summary>
            private static SemaphoreSlim semaphoreScale = new SemaphoreSlim(1, 1);
            /// <summary>
            /// Last WParam handled. It starts at -1 so the first WM_DPICHANGED always triggers the
            /// callback.
            /// </summary>
            private static int Oldscales = -1;
            private static bool isCurrentlyScaling = false;

            private enum PROCESS_DPI_AWARENESS
            {
                Process_DPI_Unaware = 0,
                Process_System_DPI_Aware = 1,
                Process_Per_Monitor_DPI_Aware = 2
            }

            internal delegate void VoidOfFloatFloatDelegate(float x, float y);

            /// <summary>
            /// Tries per-monitor awareness through SHCore first, then the older system-wide call.
            /// P/Invoke throws when a DLL or entry point is missing, and each failure here is
            /// ignored, so the form runs unaware rather than failing.
            /// </summary>
            internal static void TryEnableDPIAware(Form form)
            {
                try
                {
                    SetProcessDpiAwareness(PROCESS_DPI_AWARENESS.Process_Per_Monitor_DPI_Aware);
                }
                catch
                {
                    try
                    {
                        SetProcessDPIAware();
                    }
                    catch
                    {
                    }
                }
            }

            internal static void Check_WM_DPICHANGED_WM_NCCREATE(VoidOfFloatFloatDelegate CallBackWithScale, System.Windows.Forms.Message m, IntPtr hwnd)
            {
                switch (m.Msg)
                {
                    // Turns on scaling of the title bar and borders while the window is being
                    // created.
                    case 0x0081: // WM_NCCREATE
                        try
                        {
                            EnableNonClientDpiScaling(hwnd);
                        }
                        catch
                        {
                        }
                        break;
                    case 0x02E0: // WM_DPICHANGED
                        try
                        {
                            // The flag is read and set under the semaphore. A second DPI message
                            // that finds it set returns at once.
                            semaphoreScale.Wait(2000);
                            bool scaling = isCurrentlyScaling;
                            isCurrentlyScaling = true;
                            semaphoreScale.Release();
                            if (scaling)
                            {
                                return;
                            }
                            // The low word carries the X DPI and the high word the Y DPI, and
                            // dividing by 96 gives the scale. At 144 DPI both scales are 1.5.
                            int scales = m.WParam.ToInt32();
                            if (Oldscales != scales)
                            {
                                float scaleX = (scales & 0xFFFF) / 96f;
                                float scaleY = (scales >> 16) / 96f;
                                CallBackWithScale.Invoke(scaleX, scaleY);
                            }
                            // Records the handled value and clears the flag after the callback, so
                            // a repeat of the same DPI is ignored.
                            semaphoreScale.Wait(2000);
                            Oldscales = scales;
                            isCurrentlyScaling = false;
                            semaphoreScale.Release();
                        }
                        catch
                        {
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Checks the license, picks the export folder, translates every label and fills the
        /// auto-select list. It ends with LiberaImport, which asks for a folder and leaves the
        /// buttons disabled because FolderOK is still false.
        /// </summary>
        public IMPORT()
        {
            InitializeComponent();
            Teltano.Licensing.LicenseProvider.Initialize(secret, "");
            // Loading and browsing work without the license. Importa throws the provider's
            // exception when this is false, so nothing is written.
            authorized = Teltano.Licensing.LicenseProvider.ValidateFeature("ISOXML-IMP");
            // Only the separator is adapted before the existence check. The fallback folder also
            // gets a new _arqGra path.
            if (!Directory.Exists(_pathExport.Replace('\\', Path.DirectorySeparatorChar)))
            {
                _pathExport = @"C:\Teltano\AgroCAD\Dados";
                _arqGra = _pathExport + @"\ltransfer.txt";
            }
            this.Text = I18n.TXT("@Isoxml_IMP_NAME");
            lbVersao.Text = I18n.TXT("@VERSAO") + ": " + this.ProductVersion.ToString();
            gb0.Text = I18n.TXT("@Adapt_gb0");
            gb1.Text = I18n.TXT("@Isoxml_IMP_VISUAL_gb1");
            gb2.Text = I18n.TXT("@Adapt_gb2");
            gb3.Text = I18n.TXT("@Adapt_gb3");
            ckbMultiFolder.Text = I18n.TXT("@Adapt_ckbMultiFolder");
            ckbWorkStatus.Text = I18n.TXT("@Adapt_ckbWorkStatus");
            ckbYieldCana.Text = I18n.TXT("@Adapt_ckbYieldCana");
            ckbCoverages.Text = I18n.TXT("@Adapt_ckbCoverages");
            ckbLinesSHP.Text = I18n.TXT("@Adapt_ckbLinesSHP");
            lbDistLiga.Text = I18n.TXT("@Adapt_lbDistLiga");
            btnImportStream.Text = I18n.TXT("@Adapt_btnImportStream");
            btnConvert.Text = I18n.TXT("@Adapt_btnConvert");
            if (_outputFormat != "JSON")
            {
                btnImport.Text = I18n.TXT("@Adapt_btnImport");
            }
            else
            {
                btnImport.Text = "Converter itens selecionados";
            }
            btnStop.Text = I18n.TXT("@Adapt_btnStop");
            lbSelect.Text = I18n.TXT("@AUTOSELECT") + ":";
            // Entries are translated type labels. SelectNodesbyType checks nodes whose text starts
            // with the label or with "(" plus the label. The JSON list leaves out the boundary and
            // guidance entries.
            if (_outputFormat != "JSON")
            {
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_Boundary"));
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_AdaptiveCurve"));
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_AbLine"));
                cbSelect.Items.Add(I18n.TXT("@Adapt_obj_AbCurve"));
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
            LiberaImport();
        }

        private void Testes()
        {
        }

        public bool authorized { get; private set; }

        /// <summary>
        /// Every window message goes through the DPI check before default handling, so WM_NCCREATE
        /// and WM_DPICHANGED are seen even though the form defines no handler for them.
        /// </summary>
        protected override void DefWndProc(ref System.Windows.Forms.Message m)
        {
            DPI_Per_Monitor.Check_WM_DPICHANGED_WM_NCCREATE(
                CallBackWithScale: SetUserFonts,
                m, Handle);
            base.DefWndProc(ref m);
        }

        /// <summary>
        /// Sets the font in pixels to 6 times the horizontal scale, so 1.5 gives 9 px. The vertical
        /// scale is ignored.
        /// </summary>
        private void SetUserFonts(float scaleFactorX, float scaleFactorY)
        {
            this.Font = new Font(this.Font.FontFamily, 6f * scaleFactorX, GraphicsUnit.Pixel);
        }

        /// <summary>
        /// Runs on the worker thread. Every control change goes through Invoke, and the extraction
        /// it starts does the same.
        /// </summary>
        private void bgw_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            this.Invoke(new Action(() => { this.Cursor = Cursors.WaitCursor; }));
            btnStop.Invoke(new Action(() => { btnStop.Enabled = true; }));
            btnImport.Invoke(new Action(() => { btnImport.Enabled = false; }));
            btnFolder.Invoke(new Action(() => { btnFolder.Enabled = false; }));
            BackgroundWorker worker = sender as BackgroundWorker;
            // Stored so deep calls can poll for cancellation and mark the run cancelled.
            _worker = worker;
            _e = e;
            if (worker.CancellationPending == true)
            {
                e.Cancel = true;
                return;
            }
            // Both buttons pass "Importa". Any other argument only disables the buttons and
            // changes the cursor.
            calledFrom = e.Argument.ToString();
            if (calledFrom == "Importa")
            {
                btnConvert.Invoke(new Action(() => { btnConvert.Enabled = false; }));
                btnImport.Invoke(new Action(() => { btnImport.Enabled = false; }));
                Importa();
                // Re-enables the buttons after Importa returns, which also happens after a cancel
                // or a caught error.
                btnConvert.Invoke(new Action(() => { btnConvert.Enabled = true; }));
                btnImport.Invoke(new Action(() => { btnImport.Enabled = true; }));
            }
        }

        /// <summary>
        /// Runs on the UI thread once the worker ends, whatever the outcome.
        /// </summary>
        private void bgw_RunWorkerCompleted(
          object sender,
          System.ComponentModel.RunWorkerCompletedEventArgs e)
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
                }
                catch (Exception)
                {
                }
                // In Import mode the process ends with exit code 1 once the drive is unmapped.
                // Only Convert keeps the form open for more work.
                Environment.Exit(1);
            }
        }

        private void bgw_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
        }

        /// <summary>
        /// Requests cancellation and then pumps messages until the worker stops. Pumping is needed
        /// because the worker blocks in Invoke calls that only the UI thread can run, so a plain
        /// wait would never end. The worker is disposed afterwards.
        /// </summary>
        private void CancelaBackgroundSafe()
        {
            if (bgw.IsBusy)
            {
                bgw.CancelAsync();
            }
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
            // Only an import run shows the interrupted status.
            if (calledFrom == "Importa")
            {
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Interromper");
                lbStatus.Refresh();
            }
        }

        private void READADAPT_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                Subst.UnmapDrive(letra);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Switches to Import mode, stops any earlier run and starts the worker with the "Importa"
        /// argument.
        /// </summary>
        private void btnImport_Click(object sender, EventArgs e)
        {
            _soConverte = false;
            CancelaBackgroundSafe();
            bgw.RunWorkerAsync("Importa");
        }

        private void btnConvert_Click(object sender, EventArgs e)
        {
            // Same start as Import, but with _soConverte set, so the form stays open and the
            // export folder can be opened afterwards.
            _soConverte = true;
            CancelaBackgroundSafe();
            bgw.RunWorkerAsync("Importa");
        }

        private void ckbLinesSHP_CheckedChanged(object sender, EventArgs e)
        {
            // The joining distance only matters when line files are produced, so its box follows
            // the checkbox.
            txtDistLiga.Enabled = ckbLinesSHP.Checked;
        }

        private void txtDistLiga_TextChanged(object sender, EventArgs e)
        {
            if (Regex.IsMatch(txtDistLiga.Text, "  ^ [0-9]"))
            {
                txtDistLiga.Text = "";
            }
        }

        /// <summary>
        /// Lets through only digits, '.' and control keys such as Backspace. Pasted text bypasses
        /// this, and the Leave parse handles it.
        /// </summary>
        private void txtDistLiga_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar)
              && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtDistLiga_Leave(object sender, EventArgs e)
        {
            // Parses with '.' as the separator. A failed parse sets _distLiga to 0, so no two
            // points join: "2.5" gives 2.5, while "1.2.3" gives 0.
            double.TryParse(txtDistLiga.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out _distLiga);
        }

        /// <summary>
        /// Opens the folder dialog and loads either one TASKDATA folder or every TASKDATA folder
        /// two levels below the chosen folder, then refreshes the buttons.
        /// </summary>
        private void btnFolder_Click(object sender, EventArgs e)
        {
            string folder = txtCaminho.Text;
            if (string.IsNullOrEmpty(folder))
            {
                folder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            }
            folder += @"\";

            VistaFolderBrowserDialog fb = new VistaFolderBrowserDialog
            {
                Description = I18n.TXT("@Adapt_fbd"),
                ShowNewFolderButton = true,
                UseDescriptionForTitle = true
            };
            DialogResult dlgRes = fb.ShowDialog();
            if (dlgRes == DialogResult.Cancel)
            {
                return;
            }
            if (dlgRes == DialogResult.OK)
            {
                // Without multi-folder, the tree and loaded models are cleared. With it, new
                // folders add to what is already shown.
                if (!ckbMultiFolder.Checked)
                {
                    DeleteCardContentsFromMemory();
                }
                selectedFolder = fb.SelectedPath;
                FolderOK = true;
                txtCaminho.Text = selectedFolder;
            }
            // The mode box locks after any pick and unlocks only when the folder turns out to be
            // neither a TASKDATA folder nor a multi-folder source.
            ckbMultiFolder.Enabled = false;
            // The case-insensitive name check means "taskdata" also qualifies.
            if (selectedFolder.EndsWith("TASKDATA", StringComparison.InvariantCultureIgnoreCase))
            {
                // Removes the previous output list so it will only name files from this session.
                if (File.Exists(_arqGra))
                {
                    File.Delete(_arqGra);
                }
                tree.Enabled = true;
                btnImportStream.Enabled = false;
                _tipoGS = "ISOXML";
                CarregaPlugins();
                ImportStream_Click(sender, e);
            }
            else if (ckbMultiFolder.Checked)
            {
                // Looks exactly two levels down, i.e. chosen\card\TASKDATA. A TASKDATA folder
                // deeper than that, or directly in the chosen folder's subfolders' children of
                // children, is not found.
                string PASTAPAI = selectedFolder;
                DirectoryInfo di = new DirectoryInfo(selectedFolder);
                string[] SUBPASTAS = Directory.GetDirectories(di.FullName);
                if (SUBPASTAS.Length > 0)
                {
                    if (File.Exists(_arqGra))
                    {
                        File.Delete(_arqGra);
                    }
                    foreach (string para_import in SUBPASTAS)
                    {
                        String[] SUBSUBPASTA = Directory.GetDirectories(para_import);
                        foreach (string para_import2 in SUBSUBPASTA)
                        {
                            if (para_import2.EndsWith("TASKDATA", StringComparison.InvariantCultureIgnoreCase))
                            {
                                // CarregaStream and ImportStream_Click read selectedFolder, so it
                                // points at each TASKDATA in turn and is restored to the parent
                                // afterwards.
                                selectedFolder = para_import2;
                                _tipoGS = "ISOXML";
                                CarregaPlugins();
                                tree.Enabled = true;
                                ImportStream_Click(sender, e);
                            }
                        }
                    }
                    // Gives every new field node a placeholder child, since the per-folder calls
                    // add nodes that an earlier pass has not yet handled.
                    AddTempNode();
                    selectedFolder = PASTAPAI;
                }
                else
                {
                    tree.Enabled = false;
                    btnImportStream.Enabled = false;
                    _tipoGS = "";
                }
            }
            else
            {
                tree.Enabled = false;
                btnImportStream.Enabled = false;
                _tipoGS = "";
                ckbMultiFolder.Enabled = true;
            }
            LiberaImport();
        }

        /// <summary>
        /// The bar runs right to left from 0 to 9. Value 0 gives 100 % and a divisor of 1. Value 5
        /// gives 50 % and a divisor of 2. Value 9 gives 10 % and a divisor of 10.
        /// </summary>
        private void trackBar_ValueChanged(object sender, EventArgs e)
        {
            int valor = trackBar.Value;
            _percent = (10 - valor) * 10;
            _fator = 100d / _percent;
        }

        /// <summary>
        /// Enables Import/Convert only when a folder was picked, content was loaded and at least
        /// one fourth-level item node is checked. lbStatus shows which condition is missing.
        /// </summary>
        private void LiberaImport()
        {
            bool LIBERA = false;
            if (FolderOK)
            {
                if (_CardContents.Count == 0)
                {
                    lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Content");
                }
                else
                {
                    bool isItemSelected = false;
                    foreach (TreeNode tnCliente in tree.Nodes)
                    {
                        foreach (TreeNode tnFazenda in tnCliente.Nodes)
                        {
                            foreach (TreeNode tnTalhao in tnFazenda.Nodes)
                            {
                                // The break leaves only the innermost loop. The outer loops keep
                                // scanning, which costs time but does not change the result.
                                foreach (TreeNode nodeItem in tnTalhao.Nodes)
                                {
                                    if (nodeItem.Checked)
                                    {
                                        isItemSelected = true;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    if (!isItemSelected)
                    {
                        lbStatus.Text = I18n.TXT("@Adapt_lbStatus_SemSelecao");
                        LIBERA = false;
                    }
                    else
                    {
                        lbStatus.Text = "";
                        LIBERA = true;
                    }
                }
            }
            else
            {
                lbStatus.Text = I18n.TXT("@Isoxml_IMP_VISUAL_lbStatus_Pasta");
                LIBERA = false;
            }
            // In JSON mode Convert is always off, and only Import follows the selection state.
            if (_outputFormat != "JSON")
            {
                btnConvert.Enabled = LIBERA;
                btnImport.Enabled = LIBERA;
            }
            else
            {
                btnConvert.Enabled = false;
                btnImport.Enabled = LIBERA;
            }
        }

        private void tree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            // Only clicks cascade. Checks set in code raise AfterCheck with another action, so the
            // cascade does not trigger itself again.
            if (e.Action == TreeViewAction.ByMouse)
            {
                int ExpandedLevel = e.Node.Level;
                switch (ExpandedLevel)
                {
                    case 0: // Level 0 (Client)
                        {
                            // The cascade only reaches expanded nodes. Children under a collapsed
                            // farm or field keep their own check state.
                            if (e.Node.IsExpanded == true)
                            {
                                foreach (TreeNode f in e.Node.Nodes)
                                {
                                    if (f.IsExpanded == true)
                                    {
                                        f.Checked = e.Node.Checked;
                                        foreach (TreeNode t in f.Nodes)
                                        {
                                            if (t.IsExpanded == true)
                                            {
                                                t.Checked = e.Node.Checked;
                                                foreach (TreeNode g in t.Nodes)
                                                {
                                                    g.Checked = e.Node.Checked;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            break;
                        }
                    case 1: // Level 1 (Farm)
                        {
                            if (e.Node.IsExpanded == true)
                            {
                                foreach (TreeNode t in e.Node.Nodes)
                                {
                                    if (t.IsExpanded == true)
                                    {
                                        t.Checked = e.Node.Checked;
                                        foreach (TreeNode g in t.Nodes)
                                        {
                                            g.Checked = e.Node.Checked;
                                        }
                                    }
                                }
                            }
                            break;
                        }
                    case 2:
                        {
                            if (e.Node.IsExpanded == true)
                            {
                                foreach (TreeNode g in e.Node.Nodes)
                                {
                                    g.Checked = e.Node.Checked;
                                }
                            }
                            break;
                        }
                    default:
                        break;
                }
            }
            // Runs after every check change, including programmatic ones, so the buttons always
            // reflect the tree.
            LiberaImport();
        }

        /// <summary>
        /// Loads the selected TASKDATA folder into the tree. Called directly by btnFolder_Click,
        /// once per folder in multi-folder mode.
        /// </summary>
        private void ImportStream_Click(object sender, EventArgs e)
        {
            btnConvert.Enabled = false;
            btnImport.Enabled = false;
            trackBar.Enabled = false;
            this.Cursor = Cursors.WaitCursor;
            btnImportStream.Text = I18n.TXT("@Adapt_carregando");
            btnImportStream.Refresh();

            DirectoryInfo di = new DirectoryInfo(selectedFolder);

            // Carrega ISOXML
            if (_tipoGS == "ISOXML")
            {
                // Shows the name of the folder that contains TASKDATA, which identifies the card.
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + di.Parent.Name + "...";
                lbStatus.Refresh();
                // Only the first data model the plugin returns is used.
                CarregaStream(0);
                if (_dataModel == null)
                {
                    this.Cursor = Cursors.Default;
                    return;
                }
                // Adds nodes to whatever is already in the tree, which multi-folder mode relies
                // on.
                PreencheNodes(_dataModel);
            }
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
            // Placeholders make every field node non-empty, so LimpaNodesVazios only removes farms
            // without fields and clients without farms. With _CardContents non-empty at least one
            // field node remains, so Nodes[0] exists.
            AddTempNode();
            tree.BeginUpdate();
            tree.ExpandAll();
            tree.EndUpdate();
            LimpaNodesVazios(tree);
            tree.Nodes[0].EnsureVisible();
            LiberaImport();
            btnImportStream.Text = I18n.TXT("@Adapt_btnImportStream");
            btnImportStream.Enabled = false;
            trackBar.Enabled = true;
            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// Gives every logged-data record a grower, farm and field, reusing or creating "NoName"
        /// entries. The tree is built client, farm, field, so records missing any level would
        /// otherwise never appear.
        /// </summary>
        private void CreateMissingCFFInLoggedData()
        {
            List<LoggedData> listLoggedData = new List<LoggedData>();
            foreach (var loggedData in _dataModel.Documents.LoggedData)
            {
                Grower grower = null;
                if (!loggedData.GrowerId.HasValue)
                {
                    // All records without a grower share one "NoName" grower. It is created only
                    // once, with a new UUID as its unique id.
                    grower = _catalog.Growers.Find(x => x.Name == "NoName");
                    if (grower == null)
                    {
                        grower = new Grower { Name = "NoName" };
                        UniqueId growerUId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        grower.Id.UniqueIds.Add(growerUId);
                        _catalog.Growers.Add(grower);
                    }
                    // The new object's reference id is used at once to link the record.
                    loggedData.GrowerId = grower.Id.ReferenceId;
                }
                else
                {
                    grower = _catalog.Growers.Find(x => x.Id.ReferenceId == loggedData.GrowerId);
                }
                Farm farm = null;
                if (!loggedData.FarmId.HasValue)
                {
                    // A "NoName" farm is reused only if it already belongs to this grower. Each
                    // grower gets its own.
                    farm = _catalog.Farms.Find(x => x.Description == "NoName" && x.GrowerId == grower.Id.ReferenceId);
                    if (farm == null)
                    {
                        farm = new Farm { Description = "NoName", GrowerId = grower.Id.ReferenceId };
                        UniqueId farmUId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        farm.Id.UniqueIds.Add(farmUId);
                        _catalog.Farms.Add(farm);
                    }
                    farm.GrowerId = grower.Id.ReferenceId;
                    loggedData.FarmId = farm.Id.ReferenceId;
                }
                else
                {
                    farm = _catalog.Farms.Find(x => x.Id.ReferenceId == loggedData.FarmId);
                    // An existing farm without a grower inherits this record's grower.
                    if (!farm.GrowerId.HasValue)
                    {
                        farm.GrowerId = grower.Id.ReferenceId;
                    }
                }
                Field field = null;
                if (!loggedData.FieldId.HasValue)
                {
                    field = _catalog.Fields.Find(x => x.Description == "NoName" && x.FarmId == farm.Id.ReferenceId && x.GrowerId == grower.Id.ReferenceId);
                    if (field == null)
                    {
                        // FarmId and GrowerId were already filled for this record in the steps
                        // above, so the new field is linked to them.
                        field = new Field { Description = "NoName", FarmId = loggedData.FarmId, GrowerId = loggedData.GrowerId };
                        UniqueId fieldUId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        field.Id.UniqueIds.Add(fieldUId);
                        _catalog.Fields.Add(field);
                    }
                    field.GrowerId = grower.Id.ReferenceId;
                    field.FarmId = farm.Id.ReferenceId;
                    loggedData.FieldId = field.Id.ReferenceId;
                }
                else
                {
                    field = _catalog.Fields.Find(x => x.Id.ReferenceId == loggedData.FieldId);
                    if (!field.GrowerId.HasValue)
                    {
                        field.GrowerId = grower.Id.ReferenceId;
                    }
                    if (!field.FarmId.HasValue)
                    {
                        field.FarmId = farm.Id.ReferenceId;
                    }
                }
                listLoggedData.Add(loggedData);
            }
            // Replaces the lazy sequence with the materialized list of the same, now-completed
            // records.
            _dataModel.Documents.LoggedData = listLoggedData.AsEnumerable();
        }

        /// <summary>
        /// Same completion for catalog fields that lack a farm or grower. This keeps fields without
        /// logged data visible in the tree.
        /// </summary>
        private void CreateMissingCFInFieldsData()
        {
            foreach (var field in _dataModel.Catalog.Fields.Where(x => !x.FarmId.HasValue || !x.GrowerId.HasValue))
            {
                Grower grower = null;
                if (!field.GrowerId.HasValue)
                {
                    grower = _catalog.Growers.Find(x => x.Name == "NoName");
                    if (grower == null)
                    {
                        grower = new Grower { Name = "NoName" };
                        UniqueId growerUId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        grower.Id.UniqueIds.Add(growerUId);
                        _catalog.Growers.Add(grower);
                    }
                    field.GrowerId = grower.Id.ReferenceId;
                }
                else
                {
                    grower = _catalog.Growers.Find(x => x.Id.ReferenceId == field.GrowerId);
                }
                Farm farm = null;
                if (!field.FarmId.HasValue)
                {
                    farm = _catalog.Farms.Find(x => x.Description == "NoName" && x.GrowerId == grower.Id.ReferenceId);
                    if (farm == null)
                    {
                        farm = new Farm { Description = "NoName", GrowerId = grower.Id.ReferenceId };
                        UniqueId farmUId = new UniqueId
                        {
                            Id = Guid.NewGuid().ToString(),
                            IdType = IdTypeEnum.UUID
                        };
                        farm.Id.UniqueIds.Add(farmUId);
                        _catalog.Farms.Add(farm);
                    }
                    farm.GrowerId = grower.Id.ReferenceId;
                    field.FarmId = farm.Id.ReferenceId;
                }
                else
                {
                    farm = _catalog.Farms.Find(x => x.Id.ReferenceId == field.FarmId);
                    if (!farm.GrowerId.HasValue)
                    {
                        farm.GrowerId = grower.Id.ReferenceId;
                    }
                }
            }
        }

        private void PreencheNodes(ApplicationDataModel dataModel)
        {
            // The fixups only run when at least one record or field is missing an id.
            if (_dataModel.Documents.LoggedData.Where(log => !log.FieldId.HasValue | !log.GrowerId.HasValue | !log.FarmId.HasValue)?.Count() > 0)
            {
                CreateMissingCFFInLoggedData();
            }
            if (_dataModel.Catalog.Fields.Where(field => !field.GrowerId.HasValue | !field.FarmId.HasValue)?.Count() > 0)
            {
                CreateMissingCFInFieldsData();
            }
            // Growers are sorted by name. A null name is replaced by the translated default label
            // before it becomes a node key.
            List<Grower> growers = _catalog.Growers.OrderBy(x => x.Name).ToList();
            for (int c = 0; c < growers.Count; c++)
            {
                Grower client = growers[c];
                if (client.Name == null)
                {
                    client.Name = I18n.TXT("@Adapt_CLIENTE");
                }
                // Nodes are keyed by their text, and later lookups use the key. When two growers
                // or farms share a name, the indexer returns the first node, so the later ones add
                // their children under it.
                tree.Nodes.Add(client.Name, client.Name);
                List<Farm> farms = _catalog.Farms.Where(x => x.GrowerId == client.Id.ReferenceId).OrderBy(x => x.Description).ToList();
                for (int f = 0; f < farms.Count; f++)
                {
                    Farm farm = farms[f];
                    if (farm.Description == null)
                    {
                        farm.Description = I18n.TXT("@Adapt_FAZENDA");
                    }
                    tree.Nodes[client.Name].Nodes.Add(farm.Description, farm.Description);
                    tree.Nodes[client.Name].Expand();
                    // Fields are matched to farms by FarmId only and sorted by description.
                    List<Field> fields = _catalog.Fields.Where(x => x.FarmId == farm.Id.ReferenceId).OrderBy(x => x.Description).ToList();
                    for (int t = 0; t < fields.Count; t++)
                    {
                        Field field = fields[t];
                        if (field.Description == null)
                        {
                            field.Description = I18n.TXT("@Adapt_TALHAO");
                        }
                        TreeNode nodeField = tree.Nodes[client.Name].Nodes[farm.Description].Nodes.Add(field.Description, field.Description);
                        tree.Nodes[client.Name].Nodes[farm.Description].Expand();
                        // Each field node carries its IDS in Tag. The same object goes into
                        // _CardContents, which LiberaImport counts.
                        IDS fieldContent = new IDS(client.Name, client.Id.ReferenceId, farm.Description, farm.Id.ReferenceId, field.Description, field.Id.ReferenceId);
                        fieldContent.dataModel = dataModel;
                        nodeField.Tag = fieldContent;
                        _CardContents.Add(fieldContent);
                    }
                }
            }
        }

        /// <summary>
        /// Adds one placeholder child under each field node that has no children yet, so the field
        /// node shows an expand arrow and survives LimpaNodesVazios.
        /// </summary>
        private void AddTempNode()
        {
            foreach (TreeNode tnCliente in tree.Nodes)
            {
                foreach (TreeNode tnFazenda in tnCliente.Nodes)
                {
                    foreach (TreeNode tnTalhao in tnFazenda.Nodes)
                    {
                        if (tnTalhao.Nodes.Count == 0)
                        {
                            tnTalhao.Nodes.Add(_charTemp);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Removes farms with no fields first, then clients left with no farms. Nodes are collected
        /// before removal because a collection cannot change while it is being enumerated.
        /// </summary>
        private void LimpaNodesVazios(TreeView tree)
        {
            List<TreeNode> delFazenda = new List<TreeNode>();
            foreach (TreeNode tnCliente in tree.Nodes)
            {
                foreach (TreeNode tnFazenda in tnCliente.Nodes)
                {
                    if (tnFazenda.Nodes.Count == 0)
                    {
                        delFazenda.Add(tnFazenda);
                    }
                }
            }
            foreach (TreeNode tnFazenda in delFazenda)
            {
                tnFazenda.Remove();
            }
            List<TreeNode> delCliente = new List<TreeNode>();
            foreach (TreeNode tnCliente in tree.Nodes)
            {
                if (tnCliente.Nodes.Count == 0)
                {
                    delCliente.Add(tnCliente);
                }
            }
            foreach (TreeNode tnCliente in delCliente)
            {
                tnCliente.Remove();
            }
        }

        /// <summary>
        /// Runs on the worker thread. Each checked item under a field goes to ExtraiDados. Success
        /// turns the item blue and failure turns it red, and either way the item is unchecked
        /// through Invoke so it is not processed again.
        /// </summary>
        private void ProcessaItensSelecionados()
        {

            foreach (TreeNode tnCliente in tree.Nodes)
            {
                foreach (TreeNode tnFazenda in tnCliente.Nodes)
                {
                    foreach (TreeNode tnTalhao in tnFazenda.Nodes)
                    {
                        // A field node whose Tag is not an IDS yields null, and ExtraiDados then
                        // returns false.
                        IDS fieldContent = (IDS)tnTalhao.Tag;
                        foreach (TreeNode nodeItem in tnTalhao.Nodes)
                        {
                            if (nodeItem.Checked)
                            {
                                if (ExtraiDados(fieldContent, nodeItem.Text))
                                {
                                    tree.Invoke(
                                        new Action(
                                        () =>
                                        {
                                            nodeItem.Checked = false;
                                            nodeItem.ForeColor = Color.Blue;
                                        }
                                    ));
                                }
                                else
                                {
                                    _anyEmpty = true;
                                    tree.Invoke(
                                        new Action(
                                        () =>
                                        {
                                            nodeItem.Checked = false;
                                            nodeItem.ForeColor = Color.Red;
                                        }
                                    ));

                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Clears every item check after a Convert run, using Invoke because it runs on the worker
        /// thread.
        /// </summary>
        private void UncheckNodes()
        {
            foreach (TreeNode tnCliente in tree.Nodes)
            {
                foreach (TreeNode tnFazenda in tnCliente.Nodes)
                {
                    foreach (TreeNode tnTalhao in tnFazenda.Nodes)
                    {
                        foreach (TreeNode nodeItem in tnTalhao.Nodes)
                        {
                            if (nodeItem.Checked)
                            {
                                tree.Invoke(
                                    new Action(
                                    () =>
                                    {
                                        nodeItem.Checked = false;
                                    }
                                    ));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks every item whose text starts with the label or with "(" plus the label, so
        /// "Harvesting" matches "(Harvesting) Soy (...)". It never unchecks, and since the checks
        /// are set in code they do not cascade.
        /// </summary>
        private void SelectNodesbyType(string selected)
        {

            foreach (TreeNode tnCliente in tree.Nodes)
            {
                foreach (TreeNode tnFazenda in tnCliente.Nodes)
                {
                    foreach (TreeNode tnTalhao in tnFazenda.Nodes)
                    {
                        foreach (TreeNode nodeItem in tnTalhao.Nodes)
                        {
                            if (nodeItem.Text.StartsWith(selected) | nodeItem.Text.StartsWith("(" + selected))
                            {
                                tree.Invoke(
                                    new Action(
                                    () =>
                                    {
                                        nodeItem.Checked = true;
                                    }
                                    ));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The combo works as a one-shot command. Resetting the index to -1 lets the same entry be
        /// picked again, and the handler call that the reset triggers is ignored by the guard.
        /// </summary>
        private void cbSelect_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cbSelect.SelectedIndex != -1)
            {
                SelectNodesbyType(cbSelect.SelectedItem.ToString());
                cbSelect.SelectedIndex = -1;
            }
        }

        private void CarregaPlugins()
        {
            // A new factory is created on every folder load, and the plugin is looked up by its
            // name in the plugin folder.
            AgGateway.ADAPT.PluginManager.PluginFactory myFactory = new AgGateway.ADAPT.PluginManager.PluginFactory(_pathPlugins);
            _Plugin = myFactory.GetPlugin("ISOv4Plugin");
        }

        /// <summary>
        /// Imports the folder in selectedFolder and keeps element posDoc of the returned models as
        /// _dataModel and _catalog.
        /// </summary>
        private ApplicationDataModel CarregaStream(int posDoc)
        {
            string physicalPath = string.Empty;
            physicalPath = selectedFolder;
            try
            {
                // In single-folder mode an unsupported folder returns without any message. Only
                // multi-folder mode reports it.
                if (!_Plugin.IsDataCardSupported(physicalPath, null))
                {
                    if (ckbMultiFolder.Checked)
                    {
                        MessageBox.Show(
                            I18n.TXT("@Adapt_ERRO_STREAM"),
                            I18n.TXT("@Isoxml_IMP_NAME"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Hand
                            );
                    }
                    return null;
                }
                // Runs the XML check on TASKDATA.XML before the plugin reads the folder. Its
                // result is not used here.
                Fix_Corrupted_XML.IsXmlOk(Path.Combine(physicalPath, "TASKDATA.XML"));
                var dataModels = _Plugin.Import(physicalPath, null);
                // ElementAt throws when posDoc is past the end, and the catch below reports it.
                _dataModel = (dataModels.Count > 0) ? dataModels.ElementAt(posDoc) : null;
                dataModels = null;
            }
            catch (Exception ex)
            {
                MessageBox.Show(
                            ex.Message,
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Hand
                          );
            }
            if (_dataModel == null)
            {
                MessageBox.Show(
                            I18n.TXT("@Adapt_ERRO_STREAM"),
                            I18n.TXT("@Isoxml_IMP_NAME"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Hand
                          );
                return null;
            }
            // The catalog is only updated when a model was obtained.
            _catalog = _dataModel.Catalog;
            return _dataModel;
        }

        /// <summary>
        /// Worker-side entry point. It checks the license, prepares the export folder and
        /// language-specific names, extracts all checked items and reports the outcome. Any
        /// exception is shown in a message box and ends the run.
        /// </summary>
        private void Importa()
        {
            try
            {
                if (!authorized)
                {
                    throw Teltano.Licensing.LicenseProvider.exception;
                }
                if (_worker.CancellationPending)
                {
                    _e.Cancel = true;
                    return;
                }
                // Counters are reset per run, while _qtPontosIgnorados keeps growing across runs.
                _anyEmpty = false;
                _qtPtsInvalidos = 0;
                _qtPontosImportados = 0;
                _qtPontosTotal = 0;
                if (!Directory.Exists(_pathExport))
                {
                    try
                    {
                        Directory.CreateDirectory(_pathExport);
                    }
                    catch (Exception)
                    {
                        MessageBox.Show(
                            I18n.TXT("@Adapt_ERRO_FOLDER") + ":\n\n" + _pathExport,
                            I18n.TXT("@Isoxml_IMP_NAME"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Hand
                            );
                        return;
                    }
                }
                if (_outputFormat == "JSON")
                {
                    // JSON output starts by deleting every earlier JSON file and the list file in
                    // the export folder.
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
                // All checked items are processed in one pass through the tree, so one failing
                // item that throws stops the items after it.
                ProcessaItensSelecionados();
                if (_anyEmpty)
                {
                    MessageBox.Show(
                                I18n.TXT("@Adapt_lbStatus_Vazio"),
                                this.Text,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information
                                );
                }
                if (_soConverte)
                {
                    if (MessageBox.Show(
                            I18n.TXT("@Adapt_lbStatus_Convertidos"),
                            I18n.TXT("@Isoxml_IMP_NAME"),
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question
                            ) == DialogResult.Yes)
                    {
                        // Opens the export folder with the shell when the user agrees.
                        System.Diagnostics.Process.Start(_pathExport);
                    }
                    UncheckNodes();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(
                            ex.Message,
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Hand
                            );
            }
        }

        /// <summary>
        /// Extracts one checked item of a field and reports whether anything was written.
        /// Operations are tried first, then the boundary label, then guidance labels. Text that
        /// matches none of them returns false.
        /// </summary>
        private bool ExtraiDados(IDS fieldContent, string itemSel)
        {
            bool ExportFromADAPT = false;
            if (fieldContent == null)
            {
                return ExportFromADAPT;
            }
            CLIENTE = fieldContent.CLIENTE_NOME;
            FAZENDA = fieldContent.FAZENDA_NOME;
            TALHAO = fieldContent.TALHAO_NOME;

            pbrImport.Invoke(
                new Action(
                () =>
                {
                    pbrImport.Visible = true;
                    pbrImport.Style = ProgressBarStyle.Marquee;
                    pbrImport.MarqueeAnimationSpeed = 50;
                    pbrImport.Value = 0;
                }
                ));
            lbStatus.Invoke(
                new Action(
                () =>
                {
                    lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Extrair") + ": " + TALHAO + " - " + itemSel + "...";
                    lbStatus.Refresh();
                }
                ));
            // The field's own model replaces the current one, so items from different cards read
            // the right catalog.
            if (fieldContent.dataModel != null)
            {
                _dataModel = fieldContent.dataModel;
                _catalog = fieldContent.dataModel.Catalog;
            }

            string itemWithoutPoints = itemSel;
            // Removes a trailing count: the text is cut three characters before the last "(". "ABC
            // - (50 pts)" becomes "ABC".
            if (itemSel.Contains("pts)"))
            {
                int intPos = itemSel.LastIndexOf("(");
                itemWithoutPoints = itemSel.Substring(0, intPos - 3);
            }
            OperacaoCampo op = fieldContent.OPERACOES.Find(x => x.NOME_TELA == itemWithoutPoints);

            if (op != null)
            {
                ExportFromADAPT = ExtraiDadosOperacao(op);
                // A forced collection after each item frees the spatial data of the finished item.
                GC.Collect();
                return ExportFromADAPT;
            }
            if (itemSel == I18n.TXT("@Adapt_obj_Boundary"))
            {
                ExportFromADAPT = ExtraiBoundaries(fieldContent);
                GC.Collect();
                return ExportFromADAPT;
            }
            // Guidance items are matched by label containment, and then by exact display text in
            // the field's guidance list.
            if ((itemSel.Contains(I18n.TXT("@Adapt_obj_AdaptiveCurve")) | itemSel.Contains(I18n.TXT("@Adapt_obj_AbCurve"))
                | itemSel.Contains(I18n.TXT("@Adapt_obj_AbLine"))))
            {
                Trajetorias trajetoria = fieldContent.GUIDANCES.Find(x => x.NOME_TELA == itemSel);
                if (trajetoria != null)
                {
                    ExportFromADAPT = ExtraiGuidances(trajetoria);
                    GC.Collect();
                    return ExportFromADAPT;
                }
            }
            return ExportFromADAPT;
        }

        /// <summary>
        /// Writes the field's boundary polygons, exterior and interior rings, to one polygon
        /// shapefile.
        /// </summary>
        private bool ExtraiBoundaries(IDS fieldContent)
        {
            bool ExportFromADAPT = false;
            _LLinhas = new List<LINHAS>();
            FieldBoundary limites = fieldContent.LIMITES;
            if (_worker.CancellationPending)
            {
                _e.Cancel = true;
                return ExportFromADAPT;
            }
            // Poligonos
            foreach (Polygon pol in limites.SpatialData.Polygons)
            {
                if (_worker.CancellationPending)
                {
                    _e.Cancel = true;
                    return ExportFromADAPT;
                }
                string nomeLinha = I18n.TXT("@Adapt_obj_BoundaryExt");
                // Exterior ring name comes first from the polygon's first context item, then from
                // the boundary description, otherwise the translated default.
                if (pol.ContextItems?.Count > 0)
                {
                    if (!string.IsNullOrEmpty(pol.ContextItems[0].Value))
                    {
                        nomeLinha = pol.ContextItems[0].Value;
                    }
                }
                else if (!string.IsNullOrEmpty(limites.Description))
                {
                    nomeLinha = limites.Description;
                }
                if (pol.ExteriorRing != null)
                {
                    // A first point with zero X or Y ends the loop over all remaining polygons,
                    // not just this one.
                    if (pol.ExteriorRing.Points?[0].X == 0.0)
                    {
                        break;
                    }
                    if (pol.ExteriorRing.Points?[0].Y == 0.0)
                    {
                        break;
                    }
                    _LLinhas.Add(new LINHAS(pol.ExteriorRing.Points, null, nomeLinha));
                }
                if (pol.InteriorRings != null)
                {
                    for (int i = 0; i < pol.InteriorRings.Count; ++i)
                    {
                        LinearRing ring = pol.InteriorRings[i];
                        nomeLinha = I18n.TXT("@Adapt_obj_BoundaryInt");
                        // Interior rings take their names by position from
                        // InteriorBoundaryAttributes when an entry exists and has a description.
                        if (limites.InteriorBoundaryAttributes.Count >= (i + 1))
                        {
                            if (limites.InteriorBoundaryAttributes[i].Description != null)
                            {
                                nomeLinha = limites.InteriorBoundaryAttributes[i].Description;
                            }
                        }
                        // Here a zero first coordinate skips only this ring.
                        if (ring.Points?[0].X != 0.0)
                        {
                            if (ring.Points?[0].Y != 0.0)
                            {
                                _LLinhas.Add(new LINHAS(ring.Points, null, nomeLinha));
                            }
                        }
                    }
                }
            }
            // Linhas
            if (_LLinhas.Count > 0)
            {
                // The boundary label is the file suffix. The named rings make ToSHP_Linhas add the
                // attribute columns.
                ToSHP_Linhas(_LLinhas, CLIENTE, FAZENDA, TALHAO, I18n.TXT("@Adapt_obj_Boundary"), FeatureType.Polygon);
                ExportFromADAPT = true;
            }
            return ExportFromADAPT;
        }

        /// <summary>
        /// Writes the patterns of one guidance group as lines to one shapefile.
        /// </summary>
        private bool ExtraiGuidances(Trajetorias guidances)
        {
            bool ExportFromADAPT = false;
            _LLinhas = new List<LINHAS>();
            foreach (int gpId in guidances.GuidancePatternIds)
            {
                GuidancePattern gp = _catalog.GuidancePatterns.Find(x => x.Id.ReferenceId == gpId);
                if (gp == null)
                {
                    // A missing pattern returns false at once, and lines collected for earlier ids
                    // are not written.
                    return ExportFromADAPT;
                }
                if (guidances.TIPO == I18n.TXT("@Adapt_obj_AbLine"))
                {
                    AbLine ablinha = (AbLine)gp;
                    // A zero A.X ends the loop over the remaining ids, while a zero A.Y skips only
                    // this pattern.
                    if (ablinha.A.X == 0.0)
                    {
                        break;
                    }
                    if (ablinha.A.Y == 0.0)
                    {
                        continue;
                    }
                    // An AB line becomes a two-point line from A to B.
                    List<Point> LISTPTS = new List<Point>
                {
                    ablinha.A,
                    ablinha.B
                };
                    _LLinhas.Add(new LINHAS(LISTPTS, null, guidances.NOME));
                }
                if ((guidances.TIPO == I18n.TXT("@Adapt_obj_AbCurve") | guidances.TIPO == I18n.TXT("@Adapt_obj_AdaptiveCurve")))
                {
                    // Both curve types are read as AbCurve. Each LineString of the shape becomes
                    // its own line unless its first point has a zero coordinate.
                    foreach (LineString ablinha in ((AbCurve)gp).Shape)
                    {
                        if (ablinha.Points?[0].X != 0.0)
                        {
                            if (ablinha.Points?[0].Y != 0.0)
                            {
                                _LLinhas.Add(new LINHAS(ablinha.Points, null, guidances.NOME));
                            }
                        }
                    }
                }
            }
            if (_LLinhas.Count > 0)
            {
                ToSHP_Linhas(_LLinhas, CLIENTE, FAZENDA, TALHAO, guidances.NOME_TELA, FeatureType.Line);
                ExportFromADAPT = true;
            }
            return ExportFromADAPT;
        }

        /// <summary>
        /// Turns one logged operation into points. It reads machine and implement details from the
        /// summary, then for each OperationData collects product names, section width and meters.
        /// It samples and converts every spatial record, filters on work status and fills in
        /// distance and speed. Finally it merges identical points, keeps the operation's product
        /// and writes JSON or a shapefile. Returns true only when points were written.
        /// </summary>
        private bool ExtraiDadosOperacao(OperacaoCampo operacao)
        {
            bool ExportFromADAPT = false;
            // Target unit for ConvertToUnit, so every width ends up in meters.
            var InternalUom = new UnitOfMeasure
            {
                Code = "m",
                Dimension = UnitOfMeasureDimensionEnum.Length,
                IsReferenceForDimension = false,
                Offset = 0,
                Scale = 0
            };
            LFINAL = new SpatialValue[0];
            _LDados = new List<List<string>>();
            int rnum = 0;
            double? yieldPR = null;
            double? distPR = null;
            double? areaPR = null;
            double? TRASH_TOTAL = null;
            double? YIELD_TOTAL = null;
            string YIELD_UNIT = null;
            double impWidth = 0.0;
            // The first log gives the summary used for the header and is the one whose spatial
            // data is released at the end.
            LoggedData il = operacao.LOGS[0];
            string colheitadeira = string.Empty;
            string implemento = string.Empty;

            // Header
            var summary2 = _dataModel.Documents.Summaries.Where(x => x.Id.ReferenceId == il.SummaryId)?.ToList();
            if (summary2.Count > 0)
            {
                List<StampedMeteredValues> hdataLogStamp = summary2[0].SummaryData?.ToList();
                if (hdataLogStamp.Count > 0)
                {
                    List<MeteredValue> listMeteredValues = hdataLogStamp[0].Values?.ToList();
                    if (listMeteredValues.Count > 0)
                    {
                        int? id = listMeteredValues[0].DeviceConfigurationId;
                        if (id.HasValue)
                        {
                            var element_configs = _dataModel.Catalog.DeviceElementConfigurations.Where(x => x.Id.ReferenceId == id).ToList();
                            if (element_configs.Count > 0)
                            {
                                var device_elements = _dataModel.Catalog.DeviceElements.Where(x => x.Id.ReferenceId == element_configs[0].DeviceElementId).ToList();
                                if (device_elements.Count > 0)
                                {
                                    DeviceElement device = device_elements[0];
                                    // A machine gives its description or serial number as the
                                    // machine name. An implement gives its width and name. Any
                                    // other element type uses the configuration's description.
                                    if (device.DeviceElementType == DeviceElementTypeEnum.Machine)
                                    {
                                        if (device.Description != null)
                                        {
                                            colheitadeira = device.Description;
                                        }
                                        else if (device.SerialNumber != null)
                                        {
                                            colheitadeira = device.SerialNumber;
                                        }
                                    }
                                    else if (device.DeviceElementType == DeviceElementTypeEnum.Implement)
                                    {
                                        ImplementConfiguration impconfig = (ImplementConfiguration)element_configs[0];
                                        if (impconfig?.Width != null)
                                        {
                                            // When the width is a row width, the physical width is
                                            // used instead.
                                            if (impconfig.Width.Representation.Code != "vrRowWidth")
                                            {
                                                impWidth = impconfig.Width.Value.ConvertToUnit(UnitOfMeasureExtensions.ToInternalUom(InternalUom));
                                            }
                                            else if (impconfig?.PhysicalWidth != null)
                                            {
                                                impWidth = impconfig.PhysicalWidth.Value.ConvertToUnit(UnitOfMeasureExtensions.ToInternalUom(InternalUom));
                                            }
                                        }
                                        if (device.Description != null)
                                        {
                                            implemento = device.Description;
                                        }
                                        else
                                        {
                                            implemento = device.SerialNumber;
                                        }
                                    }
                                    else
                                    {
                                        colheitadeira = element_configs[0].Description;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Falls back to the catalog description when no machine name was found.
            if (string.IsNullOrEmpty(colheitadeira))
            {
                colheitadeira = _dataModel.Catalog.Description;
            }

            foreach (OperationData op in operacao.LOPDATAS)
            {
                if (_worker.CancellationPending)
                {
                    _e.Cancel = true;
                    return ExportFromADAPT;
                }

                List<string> _LINHAS2 = new List<string>();
                List<SpatialValue> _L = new List<SpatialValue>();

                // A positive width from the header wins over the section width. Header 12 m with 6
                // m sections keeps 12. With header 0 the section width is used.
                double tempVal = impWidth;
                var sections = ProcessImplementSections(op, _catalog, out impWidth);
                var actualMeters = GetMetersBySection(sections);
                if (tempVal != impWidth && tempVal > 0)
                    impWidth = tempVal;

                // Product names are collected without duplicates in id order. The first one
                // becomes productId of every point of this OperationData.
                foreach (int prod in op.ProductIds)
                {
                    // Produto: Variedades
                    var produto = _catalog.Products.FirstOrDefault(x => x.Id.ReferenceId == prod);
                    if (produto != null)
                    {
                        CropVarietyProduct variedade = null;
                        if (produto.Description == null)
                        {
                            // A variety without a description is named after its crop.
                            if (produto.ProductType == ProductTypeEnum.Variety)
                            {
                                variedade = (CropVarietyProduct)produto;
                                Crop cultura = _catalog.Crops.FirstOrDefault(x => x.Id.ReferenceId == variedade.CropId);
                                if (!_LINHAS2.Contains(cultura.Name))
                                {
                                    _LINHAS2.Add(cultura.Name);
                                }
                            }
                            else if (!_LINHAS2.Contains(produto.Description))
                            {
                                _LINHAS2.Add(produto.Description);
                            }
                        }
                        else if (!_LINHAS2.Contains(produto.Description))
                        {
                            _LINHAS2.Add(produto.Description);
                        }
                    }
                }
                try
                {
                    // pt1 at (0, 0) means "no previous point yet", so the first record gets no
                    // distance or speed.
                    Teltano.FieldData.Point pt1 = new Teltano.FieldData.Point(0.0, 0.0);
                    DateTime t1 = new DateTime();
                    foreach (SpatialRecord pt in op.GetSpatialRecords.Invoke())
                    {
                        try
                        {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return ExportFromADAPT;
                        }
                        distPR = 0;
                        double PointsToMark = 0;
                        double distancia_entre_pt = 0;
                        double velocidade_vehicle_speed = 0;
                        bool gravaPonto = false;
                        rnum += 1;
                        if (_percent != 100)
                        {
                            // Keeps records whose remainder is neither 0 nor above 1. With a
                            // divisor of 2, records 1, 3, 5 are kept. With 10, records 1, 11, 21
                            // are kept. With 30 % the divisor is 3.333, and record 4 gives 0.667,
                            // so it is also kept.
                            double PTP = rnum % _fator;
                            if (PTP == 0 || PTP > 1)
                            {
                                continue;
                            }
                        }
                        // Counted first and uncounted again if the point turns out to be empty or
                        // filtered.
                        _qtPontosImportados += 1;
                        List<MeterValue> measurements = new List<MeterValue>();
                        double Lat = ((Point)pt.Geometry).Y;
                        double Lon = ((Point)pt.Geometry).X;
                        // Ponto Vazio
                        if (Lat == 0 || Lon == 0)
                        {
                            _qtPontosImportados -= 1;
                            _qtPtsInvalidos += 1;
                            continue;
                        }
                        double? altitude = ((Point)pt.Geometry).Z;
                        DateTime TIMESTAMP = pt.Timestamp;
                        // Converted to UTM so distances between points come out in meters.
                        var utmPt = new Teltano.FieldData.Point(Lon, Lat).ToUtm(false);
                        if (pt1.X != 0 && pt1.Y != 0)
                        {
                            TimeSpan ts = TIMESTAMP.Subtract(t1);
                            distancia_entre_pt = ts.TotalSeconds;
                            PointsToMark = utmPt.Distance(pt1);
                            t1 = TIMESTAMP;
                            pt1 = utmPt;
                            if (PointsToMark > 0 && distancia_entre_pt > 0)
                            {
                                // Speed in km/h from meters per second: 10 m in 2 s is 5 m/s,
                                // which gives 18 km/h. It stays 0 when the time or distance step
                                // is zero.
                                velocidade_vehicle_speed = (PointsToMark / distancia_entre_pt) * 3.6;
                            }
                        }
                        else
                        {
                            t1 = TIMESTAMP;
                            pt1 = utmPt;
                        }
                        foreach (var item in actualMeters.Keys)
                        {
                            if (_worker.CancellationPending)
                            {
                                _e.Cancel = true;
                                return ExportFromADAPT;
                            }
                            foreach (var met in actualMeters[item])
                            {
                                if (_worker.CancellationPending)
                                {
                                    _e.Cancel = true;
                                    return ExportFromADAPT;
                                }
                                var measurement = pt.GetMeterValue(met);
                                if (measurement != null)
                                {
                                    MeterValue objMeterValue = new MeterValue();
                                    // Data collection and transport operations keep only the
                                    // recording and task-controller status meters.
                                    if ((op.OperationType == OperationTypeEnum.DataCollection | op.OperationType == OperationTypeEnum.Transport) &
                                    (met.Representation.Code != "dtRecordingStatus") & (met.Representation.Code != "dtTaskControllerStatus"))
                                    {
                                        continue;
                                    }
                                    // Keys starting with "vr" or "dti" keep their code. Others are
                                    // named by description: "In Work" becomes dtRecordingStatus,
                                    // and "Fuel..." keeps the description.
                                    if (!(met.Representation.Code.StartsWith("vr", StringComparison.InvariantCultureIgnoreCase) |
                                        met.Representation.Code.StartsWith("dti", StringComparison.InvariantCultureIgnoreCase)))
                                    {
                                        if (met.Representation.Description != null)
                                        {
                                            if (met.Representation.Description.StartsWith("In Work", StringComparison.InvariantCultureIgnoreCase)
                                                | met.Representation.Code == "dtRecordingStatus")
                                            {
                                                objMeterValue.key = "dtRecordingStatus";
                                            }
                                            else if (met.Representation.Description.StartsWith("Fuel", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                objMeterValue.key = met.Representation.Description;
                                            }
                                            else
                                            {
                                                objMeterValue.key = met.Representation.Code;
                                            }
                                        }
                                        else
                                        {
                                            objMeterValue.key = met.Representation.Code;
                                        }
                                    }
                                    else
                                    {
                                        objMeterValue.key = met.Representation.Code;
                                    }
                                    if (met is EnumeratedWorkingData)
                                    {
                                        // Enumerated meters store the enumeration value as the
                                        // value and its code as the unit.
                                        var dataLogEnu = measurement as EnumeratedValue;
                                        objMeterValue.value = (dataLogEnu != null) ? dataLogEnu.Value.Value.ToString(_invariantCulture).Trim() : "";
                                        objMeterValue.unit = (dataLogEnu != null) ? dataLogEnu.Value.Code.ToString(_invariantCulture).Trim() : "";
                                    }
                                    else
                                    {
                                        var dataLogNum = measurement as NumericRepresentationValue;
                                        // Keys starting with "E" are renamed to the user-provided
                                        // unit code when that code still has a letter, digit, '_'
                                        // or '-' left after stripping everything else.
                                        if (objMeterValue.key.StartsWith("E", StringComparison.InvariantCultureIgnoreCase) & dataLogNum.UserProvidedUnitOfMeasure.Code != null)
                                        {
                                            if (!string.IsNullOrEmpty(Regex.Replace(dataLogNum.UserProvidedUnitOfMeasure.Code, "[^A-Za-z0-9_-]", "")))
                                            {
                                                objMeterValue.key = dataLogNum.UserProvidedUnitOfMeasure.Code;
                                            }
                                        }
                                        // Value scaling depends on the user unit. Scale 1 keeps
                                        // the raw value. Scale 0 goes through ConverteUnidade.
                                        // Units starting with "kg" or "l" keep the raw value. Any
                                        // other unit multiplies by the scale, e.g. 250 × 0.1 = 25.
                                        if (dataLogNum.UserProvidedUnitOfMeasure.Scale == 1)
                                        {
                                            objMeterValue.value = (dataLogNum != null) ? dataLogNum.Value.Value.ToString(_invariantCulture).Trim() : "";
                                        }
                                        else if (dataLogNum.UserProvidedUnitOfMeasure.Scale == 0)
                                        {
                                            ConverteUnidade(dataLogNum.Value.Value, dataLogNum.UserProvidedUnitOfMeasure.Code.Trim(), out double valor, out string unidade);
                                            objMeterValue.value = valor.ToString(_invariantCulture).Trim();
                                        }
                                        else if (dataLogNum.UserProvidedUnitOfMeasure.Code != null)
                                        {
                                            if (dataLogNum.UserProvidedUnitOfMeasure.Code.StartsWith("kg", StringComparison.InvariantCultureIgnoreCase) |
                                              dataLogNum.UserProvidedUnitOfMeasure.Code.StartsWith("l", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                objMeterValue.value = (dataLogNum != null) ? dataLogNum.Value.Value.ToString(_invariantCulture).Trim() : "";
                                            }
                                            else
                                            {
                                                objMeterValue.value = (dataLogNum != null) ? (dataLogNum.Value.Value * dataLogNum.UserProvidedUnitOfMeasure.Scale).ToString(_invariantCulture).Trim() : "";
                                            }
                                        }
                                        else
                                        {
                                            objMeterValue.value = (dataLogNum != null) ? (dataLogNum.Value.Value * dataLogNum.UserProvidedUnitOfMeasure.Scale).ToString(_invariantCulture).Trim() : "";
                                        }
                                        // The unit comes from the user-provided code, otherwise
                                        // from the value's own unit, otherwise it is empty.
                                        if (dataLogNum != null)
                                        {
                                            if (dataLogNum.UserProvidedUnitOfMeasure.Code != null)
                                            {
                                                objMeterValue.unit = dataLogNum.UserProvidedUnitOfMeasure.Code.ToString().Trim();
                                            }
                                            else if (dataLogNum.Value.UnitOfMeasure.Code != null)
                                            {
                                                objMeterValue.unit = dataLogNum.Value.UnitOfMeasure.Code.ToString().Trim();
                                            }
                                            else
                                            {
                                                objMeterValue.unit = "";
                                            }
                                        }
                                        else
                                        {
                                            objMeterValue.unit = "";
                                        }
                                        // With the cane option on, the latest raw yield, trash
                                        // percentage and distance are kept for the net-yield
                                        // calculation below.
                                        if (ckbYieldCana.Checked)
                                        {
                                            if (objMeterValue.key == "vrYieldRawMassCane")
                                            {
                                                YIELD_TOTAL = Convert.ToDouble(objMeterValue.value, _invariantCulture);
                                                YIELD_UNIT = objMeterValue.unit;
                                            }
                                            else if (objMeterValue.key == "vrHarvestTrash")
                                            {
                                                TRASH_TOTAL = Convert.ToDouble(objMeterValue.value, _invariantCulture);
                                            }
                                            else if (objMeterValue.key == "vrDistanceTraveled")
                                            {
                                                distPR = Convert.ToDouble(objMeterValue.value, _invariantCulture);
                                            }
                                        }
                                        // Rate, yield and speed keys are normalized. Actual and
                                        // target rates get the language-specific names, and units
                                        // are converted to the listed metric forms, e.g. lb/ac to
                                        // kg/ha or m/s to km/h.
                                        if (objMeterValue.key == "vrAppRateMassActual" || objMeterValue.key == "vrAppRateMassTarget"
                                        || objMeterValue.key == "vrAppRateVolumeActual" || objMeterValue.key == "vrAppRateVolumeTarget"
                                        || objMeterValue.key == "vrAppRateVolumeSetPoint" || objMeterValue.key == "vrSeedRateMassActual"
                                        || objMeterValue.key == "vrSeedRateMassTarget" || objMeterValue.key == "vrSeedRateSeedsActual"
                                        || objMeterValue.key == "vrSeedRateSeedsTarget" || objMeterValue.key == "vrSeedRateSeedsSetPoint"
                                        || objMeterValue.key == "vrAreaProductivity" || objMeterValue.key == "vrMassProductivity"
                                        || objMeterValue.key == "vrYieldWetMassFlow" || objMeterValue.key == "vrYieldMassPerArea"
                                        || objMeterValue.key == "vrYieldWetMassPerArea" || objMeterValue.key == "vrYieldWetMass"
                                        || objMeterValue.key == "vrYieldRawMassCanePerArea" || objMeterValue.key == "vrYieldRawMassCane"
                                        || objMeterValue.key == "vrWheelSpeed" || objMeterValue.key == "vrVehicleSpeed"
                                        || objMeterValue.key == "vrGPSSpeed")
                                        {
                                            if (objMeterValue.key == "vrAppRateMassActual" || objMeterValue.key == "vrAppRateVolumeActual"
                                            || objMeterValue.key == "vrSeedRateMassActual" || objMeterValue.key == "vrSeedRateSeedsActual")
                                            {
                                                objMeterValue.key = RATEACTUAL_ATT;
                                            }
                                            else if (objMeterValue.key == "vrAppRateMassTarget" || objMeterValue.key == "vrAppRateVolumeTarget"
                                            || objMeterValue.key == "vrAppRateVolumeSetPoint" || objMeterValue.key == "vrSeedRateMassTarget"
                                            || objMeterValue.key == "vrSeedRateSeedsTarget" || objMeterValue.key == "vrSeedRateSeedsSetPoint")
                                            {
                                                objMeterValue.key = RATETARGET_ATT;
                                            }
                                            string en1 = TeltanoMath.UnitNameFromAdapt(dataLogNum.Value.UnitOfMeasure.Code);
                                            string en2 = en1;
                                            switch (en1)
                                            {
                                                case "mm3/m2":
                                                case "cm3/m2":
                                                case "l/m2":
                                                case "ml/ha": en2 = "l/ha"; break;

                                                case "mm3":
                                                case "cm3":
                                                case "m3": en2 = "l"; break;

                                                case "mg/m2":
                                                case "g/m2":
                                                case "g/ha":
                                                case "mg/ha":
                                                case "lb/ac":
                                                case "lb/ha": en2 = "kg/ha"; break;

                                                case "mg":
                                                case "g":
                                                case "lb": en2 = "kg"; break;

                                                case "lb/hr": en2 = "kg/hr"; break;

                                                case "mg/s":
                                                case "mg/sec":
                                                case "g/s":
                                                case "g/sec":
                                                case "lb/s":
                                                case "lb/sec": en2 = "kg/s"; break;

                                                case "ac/h":
                                                case "ac/hr": en2 = "ha/hr"; break;

                                                case "seeds/ac": en2 = "seeds/ha"; break;

                                                case "ac": en2 = "ha"; break;

                                                case "m/s":
                                                case "m/sec":
                                                case "meters per second":
                                                case "mi/h":
                                                case "mi/hr": en2 = "km/h"; break;

                                            }
                                            // A value of exactly "0" is not converted. Only its
                                            // unit is replaced.
                                            if (objMeterValue.value != "0")
                                            {
                                                string converted = TeltanoMath.ConvertUnit(objMeterValue.value, en1, en2, null);
                                                objMeterValue.value = converted;
                                                objMeterValue.unit = en2;
                                                if (op.OperationType == OperationTypeEnum.Fertilizing | op.OperationType == OperationTypeEnum.CropProtection)
                                                {
                                                    gravaPonto = false;
                                                }
                                            }
                                            else
                                            {
                                                objMeterValue.unit = en2;
                                            }
                                        }
                                        else if (objMeterValue.key == "0046" || objMeterValue.key == "vrWorkingWidthActual")
                                        {
                                            // A working width only ever raises impWidth, e.g. 6
                                            // then 9 leaves 9. The larger value then holds for all
                                            // later points and is stored in meters.
                                            double largura = dataLogNum.Value.ConvertToUnit(UnitOfMeasureExtensions.ToInternalUom(InternalUom));
                                            if (impWidth < largura)
                                            {
                                                impWidth = largura;
                                            }
                                            if (impWidth > 0)
                                            {
                                                objMeterValue.value = impWidth.ToString(_invariantCulture);
                                                objMeterValue.unit = "m";
                                            }
                                        }
                                    }
                                    // When two meters produce the same key, the first one's value
                                    // is kept for the point.
                                    if (measurements.Find(x => x.key == objMeterValue.key) == null)
                                    {
                                        measurements.Add(objMeterValue);
                                    }
                                }
                            }
                        }
                        // Adds the known implement width as vrWidth when no meter supplied it.
                        if (impWidth > 0)
                        {
                            MeterValue meterLarg = measurements.Find(x => x.key == "vrWidth");
                            if (meterLarg == null)
                            {
                                meterLarg = new MeterValue
                                {
                                    key = "vrWidth",
                                    value = impWidth.ToString(_invariantCulture)
                                };
                                measurements.Add(meterLarg);
                            }
                        }
                        if (!ckbWorkStatus.Checked && gravaPonto != false)
                        {
                            _qtPontosImportados -= 1;
                            _qtPontosIgnorados += 1;
                            continue;
                        }
                        else
                        {
                            // Points without a recording status get value "1" with unit 5003. An
                            // existing "0" gets unit 5004 and "1" gets 5003. ToSHP_Pontos splits
                            // lines on these unit codes.
                            MeterValue meterWS = measurements.Find(x => x.key == "dtRecordingStatus");
                            if (meterWS == null)
                            {
                                meterWS = new MeterValue();
                                meterWS.key = "dtRecordingStatus";
                                meterWS.unit = "5003";
                                meterWS.value = "1";
                                measurements.Add(meterWS);
                            }
                            else
                             if (meterWS.value == "0")
                            {
                                meterWS.unit = "5004";
                            }
                            else
                                if (meterWS.value == "1")
                            {
                                meterWS.unit = "5003";
                            }


                            // Every point of this OperationData gets the first collected product
                            // name, or an empty string when there is none.
                            string localProduto = "";
                            if (_LINHAS2.Count > 0)
                            {
                                localProduto = _LINHAS2[0];
                            }
                            // Unless the work-status box is checked, points with unit 5004 are
                            // dropped and counted as ignored.
                            if (!ckbWorkStatus.Checked)
                            {
                                MeterValue info = measurements.Find(x => x.key == "dtRecordingStatus");
                                if (info != null)
                                {
                                    if (info.unit == "5004")
                                    {
                                        _qtPontosImportados -= 1;
                                        _qtPontosIgnorados += 1;
                                        continue;
                                    }
                                }
                            }
                            // Without a logged distance, the UTM step from the previous point is
                            // used, and distance and speed attributes are added if absent. On the
                            // first point both are 0.
                            if (distPR == null || distPR == 0)
                            {
                                distPR = (PointsToMark);
                                MeterValue distanciaV = measurements.Find(x => x.key == "vrDistanceTraveled");
                                if (distanciaV == null)
                                {
                                    distanciaV = new MeterValue();
                                    distanciaV.key = "vrDistanceTraveled";
                                    distanciaV.unit = "m";
                                    distanciaV.value = Convert.ToString(distPR, _invariantCulture);
                                    measurements.Add(distanciaV);
                                }
                                MeterValue velocidadeV = measurements.Find(x => x.key == "vrVehicleSpeed");
                                if (velocidadeV == null)
                                {
                                    velocidadeV = new MeterValue();
                                    velocidadeV.key = "vrVehicleSpeed";
                                    velocidadeV.unit = "km/h";
                                    velocidadeV.value = Convert.ToString(velocidade_vehicle_speed, _invariantCulture);
                                    measurements.Add(velocidadeV);
                                }
                            }

                            if (ckbYieldCana.Checked && YIELD_TOTAL != null && TRASH_TOTAL != null)
                            {
                                // Net yield removes the trash share: raw 1000 with 5 % trash gives
                                // 950.
                                double? rendimento = YIELD_TOTAL - ((TRASH_TOTAL / 100) * YIELD_TOTAL);
                                MeterValue variable = new MeterValue();
                                variable.key = I18n.TXT("@Adapt_RENDIMENTO");
                                variable.unit = YIELD_UNIT;
                                variable.value = rendimento.ToString();
                                measurements.Add(variable);
                                if (!yieldPR.HasValue)
                                {
                                    yieldPR = 0;
                                }
                                yieldPR += rendimento;
                                if (!areaPR.HasValue)
                                {
                                    areaPR = 0;
                                }
                                // areaPR sums the per-point distances. The summary later turns it
                                // into an area.
                                areaPR += distPR;
                            }
                            SpatialValue spatialValue = new SpatialValue
                            {
                                productId = localProduto,
                                latitude = Lat,
                                longitude = Lon,
                                elevation = altitude,
                                atts = measurements,
                                timeStamp = TIMESTAMP
                            };
                            lock (_L)
                            {
                                _L.Add(spatialValue);
                            }
                        }
                        }
                        catch (Exception)
                        {
                            // A failing record only counts as invalid. The loop moves on to the
                            // next record.
                            _qtPtsInvalidos += 1;
                        }
                    }
                }
                catch (Exception)
                {
                    // A failure while enumerating the records stops this OperationData and counts
                    // one invalid point. Points already gathered are still appended below.
                    _qtPtsInvalidos += 1;
                }
                var temp = _L;
                // Appends this OperationData's points to the operation-wide set.
                LFINAL = LFINAL.Concat(temp).ToArray();
            }
            il.ReleaseSpatialData.Invoke();
            // Reset here so that only the writers below set the count of exported points.
            _qtPontosImportados = 0;

            _impWidth = impWidth;
            // Filtra pontos que ocorreram em mesmo local
            LFINAL = LFINAL.MergeIdenticalPoints();
            // Points are grouped by product and only the group whose key equals the operation's
            // product is exported. First throws when none matches, and Importa's catch reports
            // that.
            var grouped = LFINAL.OrderBy(x => x.productId).GroupBy(x => x.productId).ToArray();
            if (grouped.Length > 0)
            {
                List<SpatialValue> ptsExport = grouped.First(x => x.Key == operacao.PRODUTO).ToList();
                if (ptsExport.Count > 1)
                {
                    // The first point is dropped when its attribute count differs from the second
                    // point's.
                    if (ptsExport[0].atts.Count != ptsExport[1].atts.Count)
                    {
                        ptsExport.RemoveAt(0);
                    }
                }

                if (_outputFormat == "JSON")
                {
                    ToJson(ptsExport.ToList(), CLIENTE, FAZENDA, TALHAO, operacao.NOME_OPERACAO, operacao.DATA, impWidth);
                }
                else
                {
                    ToSHP_Pontos(ptsExport.ToArray(), CLIENTE, FAZENDA, TALHAO, operacao.OPERACAO, operacao.DATA, true);
                }
            }
            if (_qtPontosImportados > 0)
            {
                if (ckbYieldCana.Checked && yieldPR.HasValue)
                {
                    SpatialValue firstValue = grouped.FirstOrDefault()?.FirstOrDefault() ?? default;
                    string DISTUNITS = firstValue.atts.Find(x => x.key == "vrDistanceTraveled")?.unit.ToLowerInvariant();
                    string YIELDUNITS = firstValue.atts.Find(x => x.key == "vrYieldRawMassCane")?.unit.ToLowerInvariant();
                    double YIELD = 0;
                    // Grams are divided by 1000 and pounds by 2.20462, giving kilograms. Any other
                    // unit is taken as kilograms.
                    if (YIELDUNITS == "kg")
                    {
                        YIELD = Convert.ToDouble(yieldPR);
                    }
                    else if (YIELDUNITS == "g")
                    {
                        YIELD = Convert.ToDouble(yieldPR / 1000);
                    }
                    else if (YIELDUNITS == "lb")
                    {
                        YIELD = Convert.ToDouble(yieldPR / 2.20462);
                    }
                    else
                    {
                        YIELD = Convert.ToDouble(yieldPR);
                    }
                    double DISTANCIA = 0;
                    if (DISTUNITS == "m")
                    {
                        DISTANCIA = Convert.ToDouble(areaPR);
                    }
                    else if (DISTUNITS == "cm")
                    {
                        DISTANCIA = Convert.ToDouble(areaPR) / 100;
                    }
                    else
                    {
                        DISTANCIA = Convert.ToDouble(areaPR);
                    }
                    // Area in ha from distance times a 1.5 m swath: 2000 m gives 0.3 ha. 9000 kg
                    // over 0.3 ha gives 30 t/ha.
                    double AREA = (DISTANCIA * 1.5) / 10000;
                    double ENT = (YIELD / AREA) / 1000;
                    if (MessageBox.Show(
                        CLIENTE + "  |  " + FAZENDA + "  |  " + TALHAO + "\n" + operacao.NOME_TELA + "\n\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_Distancia") + ": " + DISTANCIA.ToString(@"N2") + " m\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_Area") + ": " + AREA.ToString(@"N2") + " ha\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_Total") + ": " + YIELD.ToString(@"N2") + " kg\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_TonHa") + ": " + ENT.ToString(@"N2") + " ton/ha\n\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_Relatorio") + " " + I18n.TXT("@Adapt_RENDIMENTO") + ".csv?",
                        I18n.TXT("@4048_$029"),
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Question
                        ) == DialogResult.Yes)
                    {
                        Yield2CSV(operacao.OPERACAO, operacao.PRODUTO, YIELD, DISTANCIA, AREA, ENT);
                    }
                }
                lbStatus.Invoke(
                    new Action(
                    () =>
                    {
                        lbStatus.Text = string.Format(@"{0,0:N0} de {0,0:N0} " + I18n.TXT("@Adapt_SUCESSO") + "!!",
                            (_qtPontosImportados - _qtPtsInvalidos), _qtPontosTotal);
                        lbStatus.Refresh();
                    }
                    ));
                ExportFromADAPT = true;
            }
            else
            {
                lbStatus.Invoke(
                    new Action(
                    () =>
                    {
                        lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Vazio");
                        lbStatus.Refresh();
                    }
                    ));
            }
            return ExportFromADAPT;
        }

        /// <summary>
        /// Collects device element uses at every depth from 0 to MaxDepth. impWidth comes from the
        /// first section with a width: that width in meters times the number of uses at its depth,
        /// e.g. 12 sections of 0.5 m give 6 m.
        /// </summary>
        private List<DeviceElementUse> ProcessImplementSections(OperationData operationData, Catalog catalog, out double impWidth)
        {
            bool catched = false;
            impWidth = 0;
            var InternalUom = new UnitOfMeasure
            {
                Code = "m",
                Dimension = UnitOfMeasureDimensionEnum.Length,
                IsReferenceForDimension = false,
                Offset = 0,
                Scale = 0
            };
            List<DeviceElementUse> sections = new List<DeviceElementUse>();
            var maxDepthLevel = operationData.MaxDepth;
            for (int i = 0; i <= maxDepthLevel; i++)
            {
                var sect = operationData.GetDeviceElementUses(i);
                int qtSects = sect.Count();
                sections.AddRange(sect);
                foreach (var section in sect)
                {
                    NumericRepresentationValue sectionWidth = new NumericRepresentationValue();
                    // Single throws unless exactly one configuration has the section's id.
                    var devConfigs = catalog.DeviceElementConfigurations.Single(config => config.Id.ReferenceId == section.DeviceConfigurationId);
                    if (devConfigs is ImplementConfiguration)
                    {
                        sectionWidth = ((ImplementConfiguration)devConfigs).PhysicalWidth;
                    }
                    else if (devConfigs is SectionConfiguration)
                    {
                        sectionWidth = ((SectionConfiguration)devConfigs).SectionWidth;
                    }
                    if (!catched && sectionWidth?.Value != null)
                    {
                        impWidth = sectionWidth.Value.ConvertToUnit(UnitOfMeasureExtensions.ToInternalUom(InternalUom)) * qtSects;
                        // A width found at depth level 3 is doubled.
                        if (i == 3)
                        {
                            impWidth = impWidth * 2;
                        }
                        catched = true;
                    }
                }
            }
            return sections;
        }

        /// <summary>
        /// Maps each section to its working data. ToDictionary throws if the same section appears
        /// twice.
        /// </summary>
        private Dictionary<DeviceElementUse, List<WorkingData>> GetMetersBySection(List<DeviceElementUse> sections)
        {
            return sections.ToDictionary(section => section, section => section.GetWorkingDatas.Invoke().ToList());
        }

        /// <summary>
        /// Shortens attribute keys into shapefile column names. It strips invalid characters, drops
        /// a "vr" prefix and cuts to 11 characters, and numbers the names when the cut makes
        /// several keys alike. "vrYieldWetMassFlow" and "vrYieldWetMassPerArea" both give
        /// "YieldWetMas", so they become "YieldWetMa1" and "YieldWetMa2".
        /// </summary>
        private string[] TrataColunas(string[] colunas)
        {
            List<string> colunasFormatadas = new List<string>();
            for (int j = 0; j <= colunas.Length - 1; j++)
            {
                string NOMECOLUNA = Regex.Replace(colunas[j], "[^A-Za-z0-9_-]", "");
                if (NOMECOLUNA.Replace(" ", "").Length > 0)
                {
                    // Only a name longer than 2 characters loses its "vr" prefix, so "vr" alone is
                    // kept.
                    if (NOMECOLUNA.Length > 2 && NOMECOLUNA.StartsWith("vr"))
                    {
                        NOMECOLUNA = NOMECOLUNA.Substring(2);
                    }
                    if (NOMECOLUNA.Length > 11)
                    {
                        NOMECOLUNA = NOMECOLUNA.Substring(0, 11);
                    }
                    string[] x;
                    // A one-character name counts only exact matches, since any longer key would
                    // contain it.
                    if (NOMECOLUNA.Length == 1)
                    {
                        x = Array.FindAll(colunas, s => s.Equals(NOMECOLUNA, StringComparison.OrdinalIgnoreCase));
                    }
                    else
                    {
                        x = Array.FindAll(colunas, s => s.Contains(NOMECOLUNA));
                    }
                    if (x.Length > 1)
                    {
                        string[] y;
                        // From 10 colliding keys on, two characters are replaced by a two-digit
                        // counter, e.g. "YieldWetM01".
                        if (x.Length < 10)
                        {
                            y = Array.FindAll(colunasFormatadas.ToArray(), s => s.StartsWith(NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 1)));
                            NOMECOLUNA = NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 1) + (y.Length + 1).ToString();
                        }
                        else
                        {
                            y = Array.FindAll(colunasFormatadas.ToArray(), s => s.StartsWith(NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 2)));
                            NOMECOLUNA = NOMECOLUNA.Substring(0, NOMECOLUNA.Length - 2) + (y.Length + 1).ToString("00");
                        }
                    }
                    Colunas coluna = new Colunas
                    {
                        Original = colunas[j],
                        Tratada = NOMECOLUNA
                    };
                    _LColunas.Add(coluna);
                    colunasFormatadas.Add(NOMECOLUNA);
                }
            }
            return colunasFormatadas.ToArray();
        }

        /// <summary>
        /// Returns the shortened column name recorded for a raw key, or the key itself when none
        /// was recorded.
        /// </summary>
        private string EncontraColuna(string nomeOri)
        {
            string NOMECOLUNA = nomeOri;
            int idx = this._LColunas.FindIndex(x => x.Original == nomeOri);
            if (idx > -1)
            {
                NOMECOLUNA = _LColunas[idx].Tratada;
            }
            return NOMECOLUNA;
        }

        /// <summary>
        /// Writes one operation's points as a JSON file with client, farm, field, date, operation
        /// name and implement width. It sets _qtPontosImportados to the number of points and
        /// returns without writing when the list is empty.
        /// </summary>
        private void ToJson(List<SpatialValue> spatialValues, string cLIENTE, string fAZENDA, string tALHAO, string nOME_OPERACAO, DateTime dATA, double lARG_IMPL)
        {
            _qtPontosImportados = spatialValues.Count;
            if (spatialValues?.Count == 0)
            {
                return;
            }
            // Adds missing attributes to the points before serialization.
            spatialValues = Database.AddMissingFields(spatialValues);
            FieldOperation fieldOperation = new FieldOperation();
            fieldOperation.CLIENT = cLIENTE;
            fieldOperation.FARM = fAZENDA;
            fieldOperation.FIELD = tALHAO;
            fieldOperation.OP_DATE = dATA;
            fieldOperation.OP_NAME = nOME_OPERACAO;
            fieldOperation.IMPL_WIDTH = lARG_IMPL;
            fieldOperation.SpatiaData = spatialValues.ToArray();
            // The random file name means each run adds new files. ApagaLogsJSon clears them at the
            // start of the next JSON run.
            string nomeArq = Path.Combine(_pathExport, Path.GetRandomFileName() + ".json");
            string output = JsonConvert.SerializeObject(fieldOperation);
            using (StreamWriter sw = new StreamWriter(nomeArq))
            {
                sw.WriteLine(output);
            }
            GravaNomeJSon(nomeArq);
        }

        /// <summary>
        /// Appends one JSON path to the list file. Unlike the shapefile variant, it writes no first
        /// line.
        /// </summary>
        private void GravaNomeJSon(string arq)
        {
            using (var streamWriter = new StreamWriter(
                 new FileStream(_arqGra, FileMode.Append, FileAccess.Write), Encoding.Default))
            {
                streamWriter.WriteLine(arq);
            }
        }

        /// <summary>
        /// Deletes every JSON file in the export folder and the list file. A failure to delete the
        /// list file is ignored, but a failure on a JSON file throws.
        /// </summary>
        internal static void ApagaLogsJSon()
        {

            foreach (var file in Directory.GetFiles(_pathExport, "*.json"))
            {
                File.Delete(file);
            }

            if (File.Exists(_arqGra))
            {
                try
                {
                    File.Delete(_arqGra);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Appends one shapefile path. A list file that did not exist yet first gets a line "1".
        /// </summary>
        private void GravaNomeSHP(string arq)
        {
            bool semArq = false;
            if (!File.Exists(_arqGra))
            {
                semArq = true;
            }
            using (var streamWriter = new StreamWriter(
                new FileStream(_arqGra, FileMode.Append, FileAccess.Write), Encoding.Default))
            {
                if (semArq)
                {
                    streamWriter.WriteLine("1");
                }
                streamWriter.WriteLine(arq);
            }
        }

        /// <summary>
        /// Writes sampled points to a point shapefile with client, farm, field, product, position,
        /// time and one column per attribute. Depending on the options it also writes work-status
        /// lines and coverage polygons. Returns false on cancel or error.
        /// </summary>
        private bool ToSHP_Pontos(
          SpatialValue[] LITENS, string CLIENTE, string FAZENDA, string TALHAO, string OPERACAO, DateTime? DATA, bool CoverageEnabled = false
          )
        {
            if (_worker.CancellationPending)
            {
                _e.Cancel = true;
                return false;
            }
            pbrImport.Invoke(
                      new Action(
                    () =>
                    {
                        pbrImport.Style = ProgressBarStyle.Blocks;
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = LITENS.Length;
                        pbrImport.Value = 0;
                    }
                    ));
            _LLinhas = new List<LINHAS>();
            List<Point> LPOINTS = new List<Point>();
            // The product of the first point names the whole file. '-' becomes '_' and '/' and ':'
            // become '-'.
            string PRODUTO = LITENS[0].productId;
            PRODUTO = PRODUTO?.Replace("-", "_");
            PRODUTO = PRODUTO?.Replace("/", "-");
            PRODUTO = PRODUTO?.Replace(":", "-");
            // The date text follows the current culture with '/' and ':' removed.
            string DTEXPORT = DATA.HasValue ? DATA.Value.ToString().Replace("/", "").Replace(":", "") : "";
            string filename = string.Empty;
            if (!string.IsNullOrEmpty(nomeDir))
                filename = filename + "_" + nomeDir + "_";
            if (!string.IsNullOrEmpty(DTEXPORT))
                filename = filename + "[" + DTEXPORT + "]";
            if (!string.IsNullOrEmpty(OPERACAO))
                filename = filename + "_" + OPERACAO.Replace("/", "-");
            if (!string.IsNullOrEmpty(PRODUTO))
                filename = filename + "_" + PRODUTO.Replace("/", "-");
            // A typical name is "[date]_Harvesting_Soy_[C]-[F]-[T]_100% - <points suffix>_(ISO)".
            // Dots are then removed and ".shp" is added.
            filename = filename + "_[" + CLIENTE + "]-[" + FAZENDA + "]-[" + TALHAO + "]";
            filename = filename + "_" + _percent.ToString() + "% - " + I18n.TXT("@Adapt_suf_PONTOS");
            filename += "_(ISO)";
            filename = filename.Replace(".", _charReplace);
            filename = filename.Replace("/", "-");
            filename += ".shp";
            filename = Path.Combine(_pathExport, filename);
            lbStatus.Invoke(
                new Action(
                () =>
                {
                    lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + @":" + "\n" + new FileInfo(filename).Name;
                    lbStatus.Refresh();
                }
                ));
            try
            {
                FeatureSet fs = new FeatureSet(new Feature().FeatureType);
                fs.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_CLIENTE"), typeof(string)));
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_FAZENDA"), typeof(string)));
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_TALHAO"), typeof(string)));
                if (!string.IsNullOrEmpty(PRODUTO))
                {
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_PRODUTO"), typeof(string)));
                }
                fs.DataTable.Columns.Add(new DataColumn("Latitude", typeof(double)));
                fs.DataTable.Columns.Add(new DataColumn("Longitude", typeof(double)));
                fs.DataTable.Columns.Add(new DataColumn("Elevation", typeof(double)));
                fs.DataTable.Columns.Add(new DataColumn("Timestamp", typeof(string)));
                int qtColunas = 1;
                // Column names come from the distinct attribute keys of all points, shortened by
                // TrataColunas.
                List<string> caixbasAtributos = Database.SearchUnique(LITENS.ToList());
                foreach (string col in TrataColunas(caixbasAtributos.ToArray()))
                {
                    if (_worker.CancellationPending)
                    {
                        _e.Cancel = true;
                        return false;
                    }
                    string nomeCol = col;
                    // dtRecordingStatus shortens to "dtRecording" and becomes the WorkStatus
                    // column. Other "dt" keys are text, and everything else is numeric.
                    if (nomeCol == "dtRecording")
                    {
                        fs.DataTable.Columns.Add(new DataColumn("WorkStatus", typeof(string)));
                        continue;
                    }
                    else if (nomeCol.StartsWith("dt"))
                    {
                        fs.DataTable.Columns.Add(new DataColumn(nomeCol, typeof(string)));
                        continue;
                    }
                    else
                    {
                        fs.DataTable.Columns.Add(new DataColumn(nomeCol, typeof(double)));
                        qtColunas += 1;
                    }
                }
                // Previous in-work point, used to decide whether the current one continues the
                // line.
                Point primPt = null;
                List<Teltano.FieldData.Point> tempLinha = new List<Teltano.FieldData.Point>();
                foreach (SpatialValue pt in LITENS)
                {
                    if (_worker.CancellationPending)
                    {
                        _e.Cancel = true;
                        return false;
                    }
                    Point currentPoint = new Point();
                    fs.CoordinateType = (CoordinateType.Z);
                    DotSpatial.Topology.Point ptFeature = new DotSpatial.Topology.Point(0.0, 0.0, 0.0);
                    ptFeature.X = pt.longitude;
                    ptFeature.Y = pt.latitude;
                    double objAltitude = (pt.elevation.HasValue) ? pt.elevation.Value : 0.0;
                    ptFeature.Z = objAltitude;
                    IFeature feature = fs.AddFeature(ptFeature);
                    tempLinha.Add(new Teltano.FieldData.Point(ptFeature.X, ptFeature.Y, ptFeature.Z));

                    currentPoint.X = ptFeature.X;
                    currentPoint.Y = ptFeature.Y;
                    currentPoint.Z = ptFeature.Z;
                    feature.DataRow[I18n.TXT("@Adapt_CLIENTE")] = CLIENTE;
                    feature.DataRow[I18n.TXT("@Adapt_FAZENDA")] = FAZENDA;
                    feature.DataRow[I18n.TXT("@Adapt_TALHAO")] = TALHAO;
                    if (!string.IsNullOrEmpty(PRODUTO))
                    {
                        feature.DataRow[I18n.TXT("@Adapt_PRODUTO")] = PRODUTO;
                    }
                    feature.DataRow["Latitude"] = pt.latitude;
                    feature.DataRow["Longitude"] = pt.longitude;
                    feature.DataRow["Elevation"] = objAltitude;
                    feature.DataRow["Timestamp"] = pt.timeStamp.ToString();
                    qtColunas = 1;
                    foreach (MeterValue objData in pt.atts)
                    {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return false;
                        }
                        string objKey = objData.key;
                        string objValue = objData.value;
                        string objUnity = objData.unit;
                        if (objKey == "dtRecordingStatus")
                        {
                            // The status value goes straight to WorkStatus and is not looked up
                            // through the column map.
                            feature.DataRow["WorkStatus"] = objData.value;
                            if (ckbLinesSHP.Checked)
                            {
                                if (objData.unit == "5003")
                                {
                                    if (primPt != null)
                                    {
                                        // An in-work point closer than _distLiga to the previous
                                        // one extends the line. An empty line first receives that
                                        // previous point.
                                        if (new Teltano.FieldData.Point(currentPoint.X, currentPoint.Y).Distance(new Teltano.FieldData.Point(primPt.X, primPt.Y)) < _distLiga)
                                        {
                                            if (LPOINTS.Count == 0)
                                            {
                                                LPOINTS.Add(primPt);
                                            }
                                            LPOINTS.Add(currentPoint);
                                        }
                                        else
                                        {
                                            // A larger gap closes the current line and starts an
                                            // empty one. The current point becomes primPt, so the
                                            // next close point restarts the line with both.
                                            _LLinhas.Add(new LINHAS(LPOINTS, PRODUTO));
                                            LPOINTS = new List<Point>();
                                        }
                                    }
                                    else
                                    {
                                        LPOINTS.Add(currentPoint);
                                    }
                                    primPt = currentPoint;
                                }
                                else if (objData.unit == "5004")
                                {
                                    // A not-working point closes the line, including itself, when
                                    // the line already has at least two points.
                                    if (LPOINTS.Count > 1)
                                    {
                                        LPOINTS.Add(currentPoint);
                                        _LLinhas.Add(new LINHAS(LPOINTS, PRODUTO));
                                        LPOINTS = new List<Point>();
                                    }
                                }
                            }
                            continue;
                        }
                        objKey = EncontraColuna(objKey);
                        // Values are stored with the current culture's decimal separator in place
                        // of '.'.
                        feature.DataRow[objKey] = objData.value.Replace(".", _decimalSeparator);
                        qtColunas += 1;
                    }
                    pbrImport.Invoke(
                        new Action(
                        () =>
                        {
                            pbrImport.PerformStep();
                        }
                        ));
                }
                if (fs.Features.Count > 0)
                {
                    // The written feature count becomes the exported-point count that
                    // ExtraiDadosOperacao tests.
                    _qtPontosImportados = fs.Features.Count;
                    string filenameWithPath = Path.Combine(_pathExport, Path.GetFileName(filename));
                    try
                    {
                        fs.SaveAs(filenameWithPath, true);
                        GravaNomeSHP(filename);
                        // Coverage needs both the checkbox and a caller that enables it.
                        // ExtraiDadosOperacao passes true.
                        if (ckbCoverages.Checked & CoverageEnabled)
                        {
                            ToSHP_Coverages(tempLinha, _impWidth, fs.DataTable, filename, "COVERAGES");
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                if (_LLinhas.Count > 0)
                {
                    // Adds the still-open line unless it is already the last one stored.
                    if (LPOINTS != _LLinhas.Last().PONTOS)
                    {
                        _LLinhas.Add(new LINHAS(LPOINTS, PRODUTO));
                    }
                    ToSHP_Linhas(_LLinhas, CLIENTE, FAZENDA, TALHAO, I18n.TXT("@Adapt_suf_LINHAS"), FeatureType.Line);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Writes a list of lines or rings as one line or polygon shapefile. Each list with fewer
        /// than two points is skipped but still advances the progress bar.
        /// </summary>
        private void ToSHP_Linhas(List<LINHAS> linhas, string CLIENTE, string FAZENDA, string TALHAO, string sufixo, FeatureType tipo)
        {
            if (_worker.CancellationPending)
            {
                _e.Cancel = true;
                return;
            }
            pbrImport.Invoke(
                      new Action(
                    () =>
                    {
                        pbrImport.Style = ProgressBarStyle.Blocks;
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = linhas.Count;
                        pbrImport.Value = 0;
                    }
                    ));
            FeatureSet fs = new FeatureSet(tipo);
            fs.CoordinateType = CoordinateType.Regular;
            fs.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
            // Named entries such as boundaries and guidances get the four attribute columns.
            // Work-status lines get none.
            if (linhas[0].NOME != null)
            {
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_CLIENTE"), typeof(string)));
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_FAZENDA"), typeof(string)));
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_TALHAO"), typeof(string)));
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@Adapt_NOME"), typeof(string)));
            }
            string PRODUTO = linhas[0].PRODUTO;
            PRODUTO = PRODUTO?.Replace("-", "_");
            PRODUTO = PRODUTO?.Replace("/", "-");
            PRODUTO = PRODUTO?.Replace(":", "-");
            string filename = string.Empty;
            if (!string.IsNullOrEmpty(nomeDir))
                filename = filename + "_" + nomeDir + "_";
            if (!string.IsNullOrEmpty(PRODUTO))
                filename = filename + "_" + PRODUTO.Replace("/", "-");
            if (!string.IsNullOrEmpty(filename))
                filename += "_";
            filename = filename + "[" + CLIENTE + "]-[" + FAZENDA + "]-[" + TALHAO + "]";
            // Only unnamed lines, i.e. work-status lines, carry the percentage in the file name.
            if (linhas[0].NOME == null)
            {
                filename = filename + "_" + _percent.ToString() + "%";
            }
            filename = filename + " - " + sufixo;
            filename += "_(ISO)";
            filename = filename.Replace(".", _charReplace);
            filename = filename.Replace("/", "-");
            filename += ".shp";
            filename = Path.Combine(_pathExport, filename);
            lbStatus.Invoke(
                new Action(
                () =>
                {
                    lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + @":" + "\n" + new FileInfo(filename).Name;
                    lbStatus.Refresh();
                }
                ));
            foreach (LINHAS linha in linhas)
            {
                if (_worker.CancellationPending)
                {
                    _e.Cancel = true;
                    return;
                }
                CoordinateList coords_linha = new CoordinateList();
                if (linha.PONTOS.Count >= 2)
                {
                    foreach (Point ptLinha in linha.PONTOS)
                    {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return;
                        }
                        coords_linha.Add(new DotSpatial.Topology.Coordinate(ptLinha.X, ptLinha.Y, 0.0), false);
                    }
                    if (coords_linha.Count >= 2)
                    {
                        IFeature feature = null;
                        if (tipo == FeatureType.Line)
                        {
                            feature = fs.AddFeature(new DotSpatial.Topology.LineString(coords_linha));

                        }
                        else
                        {
                            // For polygon output the ring's coordinates form the polygon directly.
                            feature = fs.AddFeature(new DotSpatial.Topology.Polygon(coords_linha));
                        }
                        if (linhas[0].NOME != null)
                        {
                            feature.DataRow[I18n.TXT("@Adapt_CLIENTE")] = CLIENTE;
                            feature.DataRow[I18n.TXT("@Adapt_FAZENDA")] = FAZENDA;
                            feature.DataRow[I18n.TXT("@Adapt_TALHAO")] = TALHAO;
                            feature.DataRow[I18n.TXT("@Adapt_NOME")] = linha.NOME;
                        }
                    }
                }
                pbrImport.Invoke(
                    new Action(
                    () =>
                    {
                        pbrImport.PerformStep();
                    }
                    ));
            }
            try
            {
                fs.SaveAs(filename, true);
                GravaNomeSHP(filename);
                lbStatus.Invoke(
                    new Action(
                    () =>
                    {
                        lbStatus.Text = I18n.TXT("@Adapt_SUCESSO");
                    }
                    ));
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Builds swath polygons along the exported points using the given width and saves them
        /// beside the point file. The name is the point file name with its suffix replaced.
        /// </summary>
        private void ToSHP_Coverages(List<Teltano.FieldData.Point> PtsCov, double width, DataTable dataTable_Pts, string fileNamePts, string sufixo)
        {
            if (_worker.CancellationPending)
            {
                _e.Cancel = true;
                return;
            }
            string filename = (fileNamePts).Replace(I18n.TXT("@Adapt_suf_PONTOS"), sufixo);
            pbrImport.Invoke(
                      new Action(
                    () =>
                    {
                        pbrImport.Style = ProgressBarStyle.Blocks;
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = PtsCov.Count;
                        pbrImport.Value = 0;
                    }
                    ));
            FeatureSet fs = new FeatureSet(FeatureType.Polygon);
            fs.CoordinateType = CoordinateType.Regular;
            fs.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
            lbStatus.Invoke(
                new Action(
                () =>
                {
                    lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + @":" + "\n" + new FileInfo(filename).Name;
                    lbStatus.Refresh();
                }
                ));
            if (PtsCov.Count >= 2)
            {
                // Both width arguments get the same value.
                var resultado = PtsCov.ToCoverage(width, width);
                foreach (List<Teltano.FieldData.Point> poligono in resultado)
                {
                    if (_worker.CancellationPending)
                    {
                        _e.Cancel = true;
                        return;
                    }
                    CoordinateList coords_covers = new CoordinateList();
                    foreach (Teltano.FieldData.Point ptLinha in poligono)
                    {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return;
                        }
                        coords_covers.Add(new DotSpatial.Topology.Coordinate(ptLinha.X, ptLinha.Y, 0.0), false);
                    }
                    if (coords_covers.Count >= 2)
                    {
                        fs.AddFeature(new DotSpatial.Topology.Polygon(coords_covers));
                    }
                    pbrImport.Invoke(
                        new Action(
                        () =>
                        {
                            pbrImport.PerformStep();
                        }
                        ));
                }
            }
            // The point file's attribute table is reused for the polygons.
            fs.DataTable = dataTable_Pts;
            try
            {
                fs.SaveAs(filename, true);
                GravaNomeSHP(filename);
                lbStatus.Invoke(
                    new Action(
                    () =>
                    {
                        lbStatus.Text = I18n.TXT("@Adapt_SUCESSO");
                    }
                    ));
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
        }

        /// <summary>
        /// Writes a yield summary block in front of any existing text of the CSV file, so the
        /// newest result is at the top. Fields are separated by the current culture's list
        /// separator.
        /// </summary>
        internal void Yield2CSV(string OPERACAO, string PRODUTO, double yieldFim, double distFim, double area, double tonHa)
        {
            string separador = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator;
            string nline = Environment.NewLine;
            string filename = Path.Combine(_pathExport, I18n.TXT("@Adapt_RENDIMENTO") + ".csv");
            string addTx = string.Empty;
            string currTx = string.Empty;
            addTx = addTx + I18n.TXT("@Adapt_CLIENTE") + separador + CLIENTE + nline;
            addTx = addTx + I18n.TXT("@Adapt_FAZENDA") + separador + FAZENDA + nline;
            addTx = addTx + I18n.TXT("@Adapt_TALHAO") + separador + TALHAO + nline;
            addTx = addTx + I18n.TXT("@Adapt_OPERACAO") + separador + OPERACAO + nline;
            addTx = addTx + I18n.TXT("@Adapt_PRODUTO") + separador + PRODUTO + nline;
            addTx = addTx + I18n.TXT("@Adapt_RENDIMENTO_Distancia") + separador + distFim.ToString("N2") + separador + "m" + nline;
            addTx = addTx + I18n.TXT("@Adapt_RENDIMENTO_Area") + separador + area.ToString("N2") + separador + "ha" + nline;
            addTx = addTx + I18n.TXT("@Adapt_RENDIMENTO_Total") + separador + yieldFim.ToString("N2") + separador + "kg" + nline;
            addTx = addTx + I18n.TXT("@Adapt_RENDIMENTO_TonHa") + separador + tonHa.ToString("N2") + separador + "ton/ha" + nline;
            addTx = addTx + nline;
            try
            {
                if (File.Exists(filename))
                {
                    currTx = File.ReadAllText(filename);
                }
                File.WriteAllText(filename, addTx + currTx, Encoding.Default);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Maps ADAPT operation type names to translated labels. Crop protection shares the
        /// fertilizing label and forage harvesting the harvesting label, so the auto-select entries
        /// match them. Unknown names pass through unchanged.
        /// </summary>
        private string NomeAmigavel(string original)
        {
            string retorno = original;
            switch (original)
            {
                case "Boundary":
                    retorno = I18n.TXT("@Adapt_obj_Boundary"); break;
                case "AdaptiveCurve":
                    retorno = I18n.TXT("@Adapt_obj_AdaptiveCurve"); break;
                case "AbCurve":
                    retorno = I18n.TXT("@Adapt_obj_AbCurve"); break;
                case "AbLine":
                    retorno = I18n.TXT("@Adapt_obj_AbLine"); break;
                case "Baling":
                    retorno = I18n.TXT("@Adapt_obj_Baling"); break;
                case "CropProtection":
                    retorno = I18n.TXT("@Adapt_obj_Fertilizing"); break;
                case "Fertilizing":
                    retorno = I18n.TXT("@Adapt_obj_Fertilizing"); break;
                case "ForageHarvesting":
                    retorno = I18n.TXT("@Adapt_obj_Harvesting"); break;
                case "Harvesting":
                    retorno = I18n.TXT("@Adapt_obj_Harvesting"); break;
                case "Irrigation":
                    retorno = I18n.TXT("@Adapt_obj_Irrigation"); break;
                case "Mowing":
                    retorno = I18n.TXT("@Adapt_obj_Mowing"); break;
                case "SowingAndPlanting":
                    retorno = I18n.TXT("@Adapt_obj_Planting"); break;
                case "Swathing":
                    retorno = I18n.TXT("@Adapt_obj_Swathing"); break;
                case "Tillage":
                    retorno = I18n.TXT("@Adapt_obj_Tillage"); break;
                case "Transport":
                    retorno = I18n.TXT("@Adapt_obj_Transport"); break;
                case "Unknown":
                    retorno = I18n.TXT("@Adapt_obj_Unknown"); break;
                case "Wrapping":
                    retorno = I18n.TXT("@Adapt_obj_Wrapping"); break;
            }
            return retorno;

        }

        /// <summary>
        /// "kg1ha-1" loses its trailing "-1" and every remaining '1' becomes '/', giving "kg/ha".
        /// </summary>
        internal static string AjustaUnidades(string original)
        {
            string retorno = original;
            if (original.EndsWith("-1"))
            {
                retorno = original.Substring(0, (original.Length - 2));
            }
            retorno = retorno.Replace("1", "/");
            return retorno;
        }

        /// <summary>
        /// Splits the unit code on '1', so "mg1ha-1" gives numerator "mg" and denominator "ha".
        /// Milli and centi numerators are scaled to kg, L or m: 500 mg/ha becomes 0.0005 kg/ha. The
        /// caller in ExtraiDadosOperacao uses only the converted value.
        /// </summary>
        private void ConverteUnidade(double valor, string unidade, out double valorCalculado, out string unidadeCalculada)
        {
            valorCalculado = valor;
            unidadeCalculada = unidade;
            string unidade1 = string.Empty;
            string unidade2 = string.Empty;
            string[] partes = unidadeCalculada.Split('1');
            if (partes.Length >= 2)
            {
                unidade1 = partes[0];
                // The last character of the second part is dropped, turning "ha-" into "ha".
                unidade2 = partes[1].Substring(0, partes[1].Length - 1);
                unidadeCalculada = unidade1 + "/" + unidade2;
            }
            switch (unidade1)
            {
                case "mg":
                    valorCalculado = valor / 1000000;
                    unidade1 = "kg";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
                case "g":
                    valorCalculado = valor / 1000;
                    unidade1 = "kg";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
                case "ml":
                    valorCalculado = valor / 1000;
                    unidade1 = "L";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
                case "mm":
                    valorCalculado = valor / 1000;
                    unidade1 = "m";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
                case "cm":
                    valorCalculado = valor / 100;
                    unidade1 = "m";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
            }

        }

        /// <summary>
        /// Forgets the loaded models, field list and tree, used before a single-folder load so a
        /// new folder does not mix with the old one.
        /// </summary>
        private void DeleteCardContentsFromMemory()
        {
            _dataModel = null;
            _catalog = null;
            _CardContents = new List<IDS>();
            tree.Nodes.Clear();
            GC.Collect();
        }
    }
}
