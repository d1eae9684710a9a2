/*
 * Main Windows Forms window of an import tool. The constructor translates the control captions,
 * scales the font on tall screens, clears working data and sets the default options. Long
 * operations run on the `bgw` BackgroundWorker, which picks its job from a string argument
 * ("Importa" or "CarregaPerfil"). It stores that argument in `calledFrom`, so that the Stop button
 * later knows how to restore the screen. Two helper routines open a card folder through
 * `GS3ModelFactory` and go through its data streams. One returns labels for the stream kinds it
 * finds, and the other prints stream details to the console.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.Log;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.VALVIDEX.ModelsImpl.Factories;
using RallaRia.VALVIDEX.SpatialTools.Common;

namespace ImportaDados
{
    public partial class Form1 : Form
    {
        public int QTLOG = 0;
        private System.ComponentModel.IContainer components;
        private Button btnImport;
        private GroupBox gb2;
        private RadioButton rdbLinha;
        private RadioButton rdbPonto;
        private Button btnSair;
        private PictureBox pictureBox1;
        private ProgressBar pbrImport;
        private Label lblStatus;
        private RadioButton rdbPoligono;
        private GroupBox gb5;
        private GroupBox gb6;
        private Button btnDireita;
        private Button btnEsquerda;
        private ListBox lsbDisponiveis;
        private ListBox lsbPexportar;
        private Button btnAbrir;
        private TextBox txtCaminho;
        private Label lbFolder;
        private Label lbPerfil;
        private ComboBox cbxPerfil;
        private GroupBox gb3;
        private RadioButton rdbImp;
        private RadioButton rdbTrator;
        private RadioButton rdbGS;
        private GroupBox gb4;
        private RadioButton rdbZ;
        private RadioButton rdbCompleto;
        private CheckBox ckbElev;
        private CheckBox ckbSurface;
        private GroupBox gb1;
        private RadioButton rdbSWM;
        private RadioButton rdbGuidance;
        private TextBox distLimite;
        private Label lbLimite;
        private Label lbUnidade;
        private Label lbVersao;
        /// <summary>
        /// Worker that runs the background jobs; `CancelaBackgroundSafe` cancels it, waits for it
        /// and then disposes this instance.
        /// </summary>
        private System.ComponentModel.BackgroundWorker bgw;
        private Button btnStop;
        private RadioButton rdbCTL;
        private RadioButton rdbABLine;
        private Label label2;
        private ComboBox cbxCota;
        private RadioButton rdbABCurve;
        private CheckBox ckbFlags;
        private Button btnAplicacoes;
        private TreeView treeViewChem;
        private GroupBox gb7;
        private RadioButton rdbGS3;
        private RadioButton rdbGS2;

        /// <summary>
        /// Static, so one count is shared by every instance of the form; the constructor resets it
        /// to zero.
        /// </summary>
        public static int QtSemPontos { get; set; }
        public int QtCorrompidos { get; set; }

        /// <summary>
        /// Looks up a resource string by key in `Program.myCultureInfo`; ResourceManager.GetString
        /// returns null when the key is absent.
        /// </summary>
        public string TXT(string ID)
        {
            return Idioma.ResourceManager.GetString(ID, Program.myCultureInfo);
        }
        /// <summary>
        /// Set from the worker argument in `bgw_DoWork` and compared in `btnStop_Click`; until a
        /// job has started it is empty, so Stop restores nothing.
        /// </summary>
        public string calledFrom = "";//Guarda caminho da flag de referencia para a importação dos dados

        /// <summary>
        /// `DetectaStreams` declares a local variable with the same name, which hides this field
        /// inside that method.
        /// </summary>
        string path = string.Empty;//COntém o caminho do Diretorio UsbDisk do Monitor SF
        /// <summary>
        /// InitializeComponent must come first, because every caption set below goes to a control
        /// the designer code creates.
        /// </summary>
        public Form1()
        {
            InitializeComponent();
            this.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_APPNAME");
            lbVersao.Text = AGK_Translation_Loader.I18n.TXT("@VERSAO") + ": " + ProductVersion;
            gb1.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_gb1");
            gb2.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_gb2");
            gb3.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_gb3");
            gb4.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_gb4");
            gb5.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_gb5");
            gb6.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_gb6");
            gb7.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_gb7");
            rdbGuidance.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbGuidance");
            rdbABLine.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbABLine");
            rdbABCurve.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbABCurve");
            rdbCTL.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbCTL");
            rdbSWM.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbSWM");
            lbFolder.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_lbFolder");
            lbPerfil.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_lbPerfil");
            rdbPonto.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbPonto");
            rdbLinha.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbLinha");
            rdbPoligono.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbPoligono");
            lbLimite.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_lbLimite");
            lbUnidade.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_lbUnidade");
            rdbTrator.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbTrator");
            rdbGS.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbGS");
            rdbImp.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbImp");
            rdbCompleto.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbCompleto");
            rdbZ.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_rdbZ");
            ckbFlags.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_ckbFlags");
            btnAplicacoes.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_btnAplicacoes");
            btnImport.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_btnImport");
            btnStop.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_btnStop");
            btnSair.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_btnSair");


            // On a primary screen at least 1000 pixels high the font is doubled: for a height of
            // 1080, SetUserFonts(2, 2) gives 6 * 2 = 12 px.
            DPI_Per_Monitor.TryEnableDPIAware(Form.ActiveForm);
            if (Screen.PrimaryScreen.Bounds.Height >= 1000) SetUserFonts(2.0f, 2.0f);

            QtSemPontos = 0;
            // Any exception from clearing the working folders is swallowed, so the form still
            // opens if that cleanup fails.
            try
            {
                LimpaDir("TUDO");
            }
            catch (Exception)
            {

            }

            // Default selections. The point, tractor and full-detail options and Import start
            // disabled; `btnStop_Click` is one place shown that enables them again.
            rdbGS3.Checked = true;
            rdbGuidance.Checked = true;
            rdbSWM.Checked = true;
            rdbCTL.Checked = false;
            rdbABLine.Checked = false;
            rdbABCurve.Checked = false;
            rdbPonto.Checked = true;
            rdbTrator.Checked = true;
            rdbCompleto.Checked = true;
            rdbPonto.Enabled = false;
            rdbLinha.Enabled = false;
            rdbPoligono.Enabled = false;
            rdbGS.Enabled = false;
            rdbTrator.Enabled = false;
            rdbImp.Enabled = false;
            btnImport.Enabled = false;
            rdbCompleto.Enabled = false;
            rdbZ.Enabled = false;
            ckbElev.Enabled = false;
            btnImport.Focus();
            // Needs at least one item already loaded in `cbxCota`; an empty list makes this
            // assignment throw ArgumentOutOfRangeException.
            cbxCota.SelectedIndex = 0;
            ckbFlags.Checked = true;
            btnAplicacoes.Enabled = false;
        }

        private void LimpaMem()
        {
        }
        /// <summary>
        /// Opens a fixed card folder with `_hostID` and casts the factory result to
        /// RcdModelFactory, so any other factory type throws InvalidCastException. Each stream
        /// family adds one label when it has content. The Contains checks keep every label unique
        /// even when several streams qualify.
        /// </summary>
        private List<string> DetectaStreams()
        {
            List<string> lstreams = new List<string>();
            var bgw = new System.ComponentModel.BackgroundWorker();
            var e = new System.ComponentModel.DoWorkEventArgs("teste");

            string path = "F:\\USUARIO\\Pastas Windows\\Desktop\\STREAMS\\GS3_2630";

            RcdCardModel rcdCardModel = ((RcdModelFactory)GS3ModelFactory.Create(path, _hostID)).CreateCardModel();

            IList<ILogStream> UsbEmissaoStream = rcdCardModel.LogStreams;
            UsbEmissaoStream.ToString();
            // Example: a card with 2 log streams, no AB curves and one import/export stream
            // holding 3 AB lines and no curved tracks returns ["Guidance", "ABLines"].
            if (UsbEmissaoStream.Count > 0 && !lstreams.Contains("Guidance")) lstreams.Add("Guidance");

            IList<IFieldABCurveStream> ABCurveStream = rcdCardModel.FieldABCurveStreams;
            ABCurveStream.ToString();
            if (ABCurveStream.Count > 0 && !lstreams.Contains("ABCurve")) lstreams.Add("ABCurve");

            IList<IFieldImportExportStream> FieldImportExportStreams = rcdCardModel.FieldImportExportStreams;
            FieldImportExportStreams.ToString();
            // Each import/export stream is imported before its ABLines and CurvedTrackLines are
            // counted. A second stream with AB lines adds nothing new, because of the Contains
            // check.
            foreach (IFieldImportExportStream fieldImportExportStream in FieldImportExportStreams)
            {
                fieldImportExportStream.Import();
                if (fieldImportExportStream.ABLines.Count > 0 && !lstreams.Contains("ABLines")) lstreams.Add("ABLines");
                if (fieldImportExportStream.CurvedTrackLines.Count > 0 && !lstreams.Contains("AdaptiveCurves")) lstreams.Add("AdaptiveCurves");
            }

            IList<ISurfaceWaterManagementStream> SurfaceWMap = rcdCardModel.SurfaceWaterManagementStreams;
            SurfaceWMap.ToString();
            if (SurfaceWMap.Count > 0 && !lstreams.Contains("SurfaceWM")) lstreams.Add("SurfaceWM");

            return lstreams;
        }
        /// <summary>
        /// Reads a fixed card folder and reports its contents on the console. It returns early when
        /// the folder does not exist. It imports the setup stream if one is present. For each
        /// import/export stream it imports the data, prints client, farm and field names, track
        /// counts and AB line details, and waits for ENTER between steps.
        /// </summary>
        private void testeLeituraGuidance()
        {
            string[] args = new string[] { "F:\\ARQUIVOS DE TESTES\\INTERFACE JD\\AB Lines e Circle Track Lines\\GS3_2630" };
            if (args.Length < 1)
            {
                return;
            }


            if (!Directory.Exists(args[0]))
            {
                Console.WriteLine("Specified card path doesn't exist.");
                return;
            }

            string cardPath = args[0];
            Console.WriteLine(String.Format("Card path is {0}.", cardPath));

            RcdCardModel rcdCardModel = ((RcdModelFactory)GS3ModelFactory.Create(cardPath, _hostID)).CreateCardModel();
            ISetupStream setupStream;
            setupStream = rcdCardModel.SetupStream;

            if (setupStream != null)
            {
                Console.WriteLine("");
                Console.WriteLine("SETUP STREAM - OK");
                setupStream.Import();
            }

            IList<IFieldImportExportStream> importExportStreams;

            importExportStreams = rcdCardModel.FieldImportExportStreams;

            if (importExportStreams != null)
            {
                // `ifor` is the 1-based number of the stream about to be shown, used in the
                // "n/total" prompts.
                int ifor = 1;
                Console.WriteLine("\nIMPORT/EXPORT STREAMS - OK");
                Console.WriteLine("");
                Console.WriteLine("Streams Count: " + importExportStreams.Count.ToString());
                Console.WriteLine("\n\n   ...Pressione ENTER para a Stream " + ifor.ToString() + "/" + importExportStreams.Count.ToString() + "...");
                Console.ReadLine();

                foreach (IFieldImportExportStream fieldImportExportStream in importExportStreams)
                {
                    Console.WriteLine("\n DADOS DA STREAM:\n");
                    Console.WriteLine("Stream Alias: " + fieldImportExportStream.Alias);

                    fieldImportExportStream.Import();
                    Console.WriteLine("");
                    // Goes through Field.Farm.Client after Import; a missing link anywhere in that
                    // chain throws NullReferenceException.
                    Console.WriteLine("CLIENT: " + fieldImportExportStream.Field.Farm.Client.Name.ToString());
                    Console.WriteLine("FARM: " + fieldImportExportStream.Field.Farm.Name.ToString());
                    Console.WriteLine("FIELD: " + fieldImportExportStream.Field.Name.ToString());
                    Console.WriteLine("");
                    Console.WriteLine("CURVED Track Count: " + fieldImportExportStream.CurvedTrackLines.Count.ToString());
                    Console.WriteLine("ABLines: " + fieldImportExportStream.ABLines.Count.ToString());
                    Console.WriteLine("CIRCLE Tracks Count: " + fieldImportExportStream.CircleTracks.Count.ToString());

                    Console.WriteLine("\n   ...Pressione ENTER para mais detalhes...");
                    Console.ReadLine();
                    Console.WriteLine("\n DADOS AB LINES - " + fieldImportExportStream.Field.Name.ToString() + ":");
                    int ac = 0;
                    foreach (IABLine ablin in fieldImportExportStream.ABLines)
                    {
                        Console.WriteLine("\nNome: " + ablin.Name.ToString());
                        // Commas become dots, so cultures that format -23,5 print -23.5 and each
                        // pair stays a readable "lat,long".
                        Console.WriteLine("A LAT-LONG: " + ablin.APoint.Latitude.ToString().Replace(",", ".") + "," + ablin.APoint.Longitude.ToString().Replace(",", "."));
                        Console.WriteLine("B LAT-LONG: " + ablin.BPoint.Latitude.ToString().Replace(",", ".") + "," + ablin.BPoint.Longitude.ToString().Replace(",", "."));
                        Console.WriteLine("Heading: " + ablin.Heading.ToString());
                        Console.WriteLine("East: " + ablin.EastShiftComponent.SourceValue.ToString());
                        Console.WriteLine("North: " + ablin.NorthShiftComponent.SourceValue.ToString());

                        ac = ac + 1;
                    }
                    // After the last stream `ifor` is larger than Count, so the closing message is
                    // printed instead of the next prompt.
                    ifor = ifor + 1;
                    if (ifor <= importExportStreams.Count)
                    {
                        Console.WriteLine("\n\n   ...Pressione ENTER  para a Stream " + ifor.ToString() + "/" + importExportStreams.Count.ToString() + "...");
                    }
                    else
                    {
                        Console.WriteLine("\n\n   LEITURA CONCLUIDA!\n   Pressione ENTER para encerrar...");
                    }
                    Console.ReadLine();
                }
            }
        }
        /// <summary>
        /// Every window message goes to the DPI helper first, with SetUserFonts as the callback for
        /// rescaling, and then to default processing.
        /// </summary>
        protected override void DefWndProc(ref Message m)
        {
            DPI_Per_Monitor.Check_WM_DPICHANGED_WM_NCCREATE(SetUserFonts, m, Handle);
            base.DefWndProc(ref m);
        }
        //redefine o tamanho da fonte de acordo com a resolução do monitor em utilização
        private void SetUserFonts(float scaleFactorX, float scaleFactorY)
        {
            Font = new System.Drawing.Font(Font.FontFamily, (6 * scaleFactorX), System.Drawing.GraphicsUnit.Pixel); ;
        }
        //operacao relacionada com a thread background importa/exporta os dados do Maquinarios
        private void bgw_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            this.btnStop.Invoke(new Action(() => { this.btnStop.Enabled = true; }));
            this.btnSair.Invoke(new Action(() => { this.btnSair.Enabled = false; }));


            System.ComponentModel.BackgroundWorker worker = sender as System.ComponentModel.BackgroundWorker;
            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return;
            }

            calledFrom = e.Argument.ToString();

            if ((calledFrom == "Importa"))
            {
                // Import stays disabled while the job runs; `bgw_RunWorkerCompleted` enables it
                // again.
                this.btnImport.Invoke(new Action(() => { this.btnImport.Enabled = false; }));
                Importa(worker, e);
                return;
            }

            if (calledFrom == "CarregaPerfil")
            {
                CarregaPerfil(worker, e);
                return;
            }
        }
        //resolvido problemas de sobreposição de threads - liberadas opcoes quando o background é cancelado pelo usuario
        private void bgw_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            btnStop.Enabled = false;
            btnImport.Enabled = true;
            btnSair.Enabled = true;
        }
        /// <summary>
        /// Calls Application.DoEvents while the worker is busy. This keeps processing UI messages,
        /// so the worker's Invoke calls can still finish and the wait does not block forever. The
        /// worker is disposed even when it was idle.
        /// </summary>
        private void CancelaBackgroundSafe() //se for chamado e o background estiver rodando -pausa a aplicação até o término da funcao do background
        {
            if (bgw.IsBusy)
            {
                bgw.CancelAsync();
                while (bgw.IsBusy)
                {
                    Application.DoEvents();
                }
            }
            bgw.Dispose();
        }
        //cancela a thread background no ato no clique sobre o botao stop
        private void btnStop_Click(object sender, EventArgs e)
        {
            // The worker is stopped before the progress bar is read, so Value no longer changes
            // during the calculation below.
            CancelaBackgroundSafe();
            btnStop.Enabled = false;
            pbrImport.Refresh();
            // Share of the job already done, as a percentage: Maximum 200 and Value 50 give 25.
            // With the "#" format a value of 0 prints as an empty string, so the text ends in
            // "()".
            double pdp = (100d / pbrImport.Maximum) * pbrImport.Value;

            if (calledFrom == "Importa")
            {
                // Text drawn through CreateGraphics is not kept: the next repaint of the progress
                // bar erases it. The Refresh above clears any earlier text first.
                pbrImport.CreateGraphics().DrawString(AGK_Translation_Loader.I18n.TXT("@JD_IMP_Operacao_Interrompida") + " (" + pdp.ToString("#") + "%)",
                new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 105, pbrImport.Height / 2 - 8));

                // After an interrupted import the options, profile controls and lists are enabled
                // again so a new run can be set up.
                rdbGuidance.Enabled = true;
                rdbSWM.Enabled = true;
                rdbCTL.Enabled = true;
                rdbABLine.Enabled = true;
                rdbABCurve.Enabled = true;
                rdbPonto.Enabled = true;
                rdbTrator.Enabled = true;
                rdbCompleto.Enabled = true;
                rdbPonto.Enabled = true;
                rdbLinha.Enabled = true;
                rdbPoligono.Enabled = true;
                rdbGS.Enabled = true;
                rdbImp.Enabled = true;
                btnImport.Enabled = true;
                rdbCompleto.Enabled = true;
                rdbZ.Enabled = true;
                ckbElev.Enabled = true;
                cbxPerfil.Enabled = true;
                btnEsquerda.Enabled = true;
                btnDireita.Enabled = true;
                lsbDisponiveis.Enabled = true;
                lsbPexportar.Enabled = true;
                btnStop.Enabled = false;
                ckbFlags.Enabled = true;

                return;
            }

            // For an interrupted profile load the profile selection is cleared to -1, and the
            // drop-down-closed handler runs again directly so the form reacts to the empty
            // selection.
            if ((calledFrom == "CarregaPerfil"))
            {
                lblStatus.Text = AGK_Translation_Loader.I18n.TXT("@JD_IMP_Operacao_Interrompida") + "!";
                cbxPerfil.SelectedIndex = -1;
                cbxPerfil_DropDownClosed(sender, e);
            }
        }
    }
}
