/*
 * Provides the converter's main window. Picking a source format opens a folder browser and lists
 * the shapefiles found below the chosen folder; the output checkboxes build a list of format
 * codes; Convert validates the form and then exports. Each selected shapefile is opened with SHP,
 * client, farm and field names are written to static Utils fields, and the feature sets go to
 * JD.Exporta once per chosen output format. The static fields here and in Utils are assigned just
 * before each export call, so the order of the assignments inside Conversion matters.
 */
using DotSpatial.Data;
using RallaRia.VALVIDEX.SpatialTools;
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using AGK_Translation_Loader;
using Ookii.Dialogs.WinForms;

namespace Display_Format_Converter
{
    #region MainScreen
    public class MainScreen : Form
    {
        private IContainer components = null;
        private GroupBox gbSourceFolder;
        private TextBox txtFolder;
        private GroupBox gbConvert;
        private Button btnConvert;
        private ListBox lbFormat;
        private ListBox lbItems;
        private GroupBox gbSourceFormat;
        private StatusStrip status;
        private ToolStripProgressBar progressBar;
        private GroupBox gbJD;
        private CheckBox ckbOutJD2630;
        private CheckBox ckbOutJD2600;
        private ComboBox cbxSetup;
        private CheckBox ckbOutJD1800;
        private RadioButton rbMergeTrue;
        private RadioButton rbMergeFalse;
        private GroupBox gbClient;
        private TextBox txtClient;
        private GroupBox gbFarm;
        private TextBox txtFarm;
        private GroupBox gbField;
        private RadioButton rbFieldFile;
        private RadioButton rbFieldFolder;
        private TextBox txtField;
        private CheckBox ckbCFFromDirectory;
        private GroupBox gb0;

        /// <summary>
        /// Chosen source folder, always stored with a trailing directory separator; Browse_Formato
        /// searches below it.
        /// </summary>
        internal static string selectedFolder = string.Empty;
        /// <summary>
        /// Parent folder of the shapefile or group currently being exported, reassigned before each
        /// export.
        /// </summary>
        internal static string upFolder = string.Empty;

        /// <summary>
        /// Copied from the merge radio buttons at the start of every Conversion, so it reflects the
        /// choice made when Convert was pressed.
        /// </summary>
        internal static bool mergeAllItems = false;

        /// <summary>
        /// Output format codes, rebuilt from the three checkboxes on every change; order is fixed
        /// as 2630, 1800, 2600 whatever order the boxes were ticked in.
        /// </summary>
        internal List<string> LFormatosOut = new List<string>();

        public MainScreen()
        {
            InitializeComponent();

            this.Text = Program.APPNAME + " - " + I18n.TXT("@CONVERTER_APPNAME") + "          " + I18n.TXT("@VERSAO") + ": " + this.ProductVersion.ToString();

            this.gbSourceFormat.Text = I18n.TXT("@CONVERTER_VISUAL_gbSourceFormat");
            this.gbSourceFolder.Text = I18n.TXT("@CONVERTER_VISUAL_gbSourceFolder");
            this.gbConvert.Text = I18n.TXT("@CONVERTER_VISUAL_gbConvert");

            this.gbClient.Text = I18n.TXT("@Adapt_CLIENTE");
            this.gbFarm.Text = I18n.TXT("@Adapt_FAZENDA");
            this.gbField.Text = I18n.TXT("@Adapt_TALHAO");

            this.rbFieldFolder.Text = I18n.TXT("@CONVERTER_VISUAL_rbFieldFolder");
            this.rbFieldFile.Text = I18n.TXT("@CONVERTER_VISUAL_rbFieldFile");

            this.rbMergeFalse.Text = I18n.TXT("@CONVERTER_VISUAL_rbMergeFalse");
            this.rbMergeTrue.Text = I18n.TXT("@CONVERTER_VISUAL_rbMergeTrue");
            
            this.btnConvert.Text = I18n.TXT("@CONVERTER_VISUAL_btnConvert");


            this.ckbCFFromDirectory.Text = I18n.TXT("@CONVERTER_VISUAL_rbFieldFolder");

            // The displayed names are later passed back to Formato.Analisa_Formato, so the list
            // text is what identifies the format during browsing and conversion.
            foreach (var x in Formato.LFormatosIn)
            {
                this.lbFormat.Items.Add(x.NOME);
            }

            this.ListaSetupsJD();

            // The value from Subst.GetAvailable is kept in Utils.auxDrive for later use.
            Subst.UnmapAll();
            Utils.auxDrive = Subst.GetAvailable();
        }

        /// <summary>
        /// Fills the setup combo with the names of the subdirectories of a fixed setups directory;
        /// GetDirectories throws if that directory is missing, and since this runs from the
        /// constructor the window is then not created.
        /// </summary>
        private void ListaSetupsJD()
        {
            DirectoryInfo di = new DirectoryInfo("C:\\Teltano\\AgroCAD\\JDPlugin\\Setups".Replace('\\', Path.DirectorySeparatorChar));

            foreach (var di2 in di.GetDirectories())
            {
                this.cbxSetup.Items.Add(di2.Name);
            }

            if (this.cbxSetup.Items.Count > 0)
            {
                // Selecting the first entry raises cbxSetup_SelectedIndexChanged, so Utils.setupJD
                // holds a value even if the user never touches the combo.
                this.cbxSetup.SelectedIndex = 0;
            }
        }

        private void Browse_Formato()
        {
            Formatos enumFormato = Formato.Analisa_Formato(this.lbFormat.SelectedItem.ToString());

            switch (enumFormato)
            {
                //Brimeto
                case Formatos.BRIMETO:

                    var listSHPs = Utils.SearchRecursivo(selectedFolder, "LineFeature.shp");
                    listSHPs = Utils.SearchRecursivo(selectedFolder, "Swaths.shp");

                    // With nothing found a message is shown and lbItems stays empty, so a later
                    // Convert stops at the empty-items check in Validations.
                    if (listSHPs.Count == 0)
                    {
                        System.Windows.Forms.MessageBox.Show(I18n.TXT("@CONVERTER_MSG_CVT2"), I18n.TXT("@CONVERTER_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return;
                    }

                    this.lbItems.Items.AddRange(listSHPs.ToArray());

                    break;

                //SHP genérico
                case Formatos.SHP_GENERICO:
                    // Generic shapefiles are the only case that re-enables the client, farm and
                    // field inputs, which lbFormat_SelectedIndexChanged disabled beforehand.
                    this.CFT_Enable_Disable(true);

                    var listSHPs1 = Utils.SearchRecursivo(selectedFolder, "*.shp");
                    

                    if (listSHPs1.Count == 0)
                    {
                        System.Windows.Forms.MessageBox.Show(I18n.TXT("@CONVERTER_MSG_CVT2"), I18n.TXT("@CONVERTER_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return;
                    }

                    this.lbItems.Items.AddRange(listSHPs1.ToArray());

                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Toggles the typed-name inputs together; the surrounding gb0 container is set enabled
        /// whatever the argument.
        /// </summary>
        private void CFT_Enable_Disable(bool valor)
        {
            this.gb0.Enabled = true;
            this.txtClient.Enabled = valor;
            this.txtFarm.Enabled = valor;
            this.txtField.Enabled = valor;
            this.ckbCFFromDirectory.Enabled = valor;
            this.rbFieldFolder.Enabled = valor;
            this.rbFieldFile.Enabled = valor;
        }

        private void Seta_Formato_Out()
        {
            // The setup combo is enabled only when 1800 or 2630 is ticked; 2600 alone leaves it
            // disabled.
            if (ckbOutJD1800.Checked | ckbOutJD2630.Checked)
            {
                this.cbxSetup.Enabled = true;
            }
            else if (!ckbOutJD1800.Checked & !ckbOutJD2630.Checked)
            {
                this.cbxSetup.Enabled = false;
            }

            // Example: ticking 1800 and then 2630 gives the list GS3_2630, GS2_1800.
            LFormatosOut.Clear();
            if (this.ckbOutJD2630.Checked) { LFormatosOut.Add("GS3_2630"); }
            if (this.ckbOutJD1800.Checked) { LFormatosOut.Add("GS2_1800"); }
            if (this.ckbOutJD2600.Checked) { LFormatosOut.Add("GS2_2600"); }
        }

        private void btnConvert_Click(object sender, EventArgs e)
        {
            Validations();
        }

        //Verifica se os campos foram preenchidos antes de chamar o método de conversão.
        private void Validations()
        {
            // Checks run in a fixed order (format chosen, items listed, items selected, output
            // formats chosen); the first failure shows its message and nothing is converted.
            if (this.lbFormat.SelectedItems.Count == 0)
            {
                System.Windows.Forms.MessageBox.Show(I18n.TXT("@CONVERTER_MSG_CVT0"), I18n.TXT("@CONVERTER_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            if (this.lbItems.Items.Count == 0)
            {
                System.Windows.Forms.MessageBox.Show(I18n.TXT("@CONVERTER_MSG_CVT2"), I18n.TXT("@CONVERTER_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            if (this.lbItems.SelectedIndices.Count == 0)
            {
                System.Windows.Forms.MessageBox.Show(I18n.TXT("@CONVERTER_MSG_CVT3"), I18n.TXT("@CONVERTER_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            if (this.LFormatosOut.Count == 0)
            {
                System.Windows.Forms.MessageBox.Show(I18n.TXT("@CONVERTER_MSG_CVT1"), I18n.TXT("@CONVERTER_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            //Caso tudo tenha sido preenchido, chama o método para começar a conversão.
            Conversion();
        }

        //Realiza a conversão e trata o merge caso ele seja selecionado.
        private void Conversion()
        {
            if (this.rbMergeTrue.Checked)
            {
                MainScreen.mergeAllItems = true;
            }
            else
            {
                MainScreen.mergeAllItems = false;
            }

            // Each selected file advances the bar exactly once, whether or not it opens, so the
            // bar reaches Maximum when every selected file has been handled.
            this.progressBar.Minimum = 0;
            this.progressBar.Maximum = this.lbItems.SelectedItems.Count;
            this.progressBar.Value = 0;
            this.progressBar.Step = 1;

            Formatos enumFormato = Formato.Analisa_Formato(this.lbFormat.SelectedItem.ToString());

            switch (enumFormato)
            {

                //SHPs Brimeto (LineFeature e Swaths na mesma pasta)
                case Formatos.BRIMETO:

                    //Agrupamento de resultados por cliente-fazenda-talhão
                    List<List<string>> resultsInGroup = new List<List<string>>();
                    // Names come from the three folders above the file: for
                    // ...\ClientA\FarmB\Field1\Swaths.shp, TALHAO is Field1, FAZENDA FarmB and
                    // CLIENTE ClientA. A file must sit at least three folders deep or the Parent
                    // chain yields null.
                    foreach (string result in this.lbItems.SelectedItems)
                    {

                        DirectoryInfo diItem = new DirectoryInfo(result);
                        MainScreen.upFolder = diItem.Parent.FullName;
                        Utils.CLIENTE = diItem.Parent.Parent.Parent.Name;
                        Utils.FAZENDA = diItem.Parent.Parent.Name;
                        Utils.TALHAO = diItem.Parent.Name;

                        if (resultsInGroup.Count == 0)
                        {
                            resultsInGroup.Add(new List<string>() { result });
                        }
                        else
                        {
                            // A file joins the first group whose first path contains the
                            // client\farm\field segment, so shapefiles from the same field folder
                            // (for example LineFeature.shp and Swaths.shp) are exported together.
                            List<string> group = resultsInGroup.Find(delegate (List<string> x)
                            {
                                return (x[0].Contains(Utils.CLIENTE + Path.DirectorySeparatorChar + Utils.FAZENDA + Path.DirectorySeparatorChar + Utils.TALHAO));
                            });

                            if (group == null)
                            {
                                resultsInGroup.Add(new List<string>() { result });
                            }
                            else
                            {
                                group.Add(result);
                            }
                        }
                    }

                    //Execução do "Exporta" para cada grupo de SHP (e saídas) e cada tipo de arquivo de saída
                    foreach (List<string> group in resultsInGroup)
                    {
                        // The names are recomputed from the group's first file because the
                        // grouping loop left them at the values of the last selected file.
                        DirectoryInfo diItem = new DirectoryInfo(group[0]);
                        MainScreen.upFolder = diItem.Parent.FullName;
                        Utils.CLIENTE = diItem.Parent.Parent.Parent.Name;
                        Utils.FAZENDA = diItem.Parent.Parent.Name;
                        Utils.TALHAO = diItem.Parent.Name;

                        // fs1 receives any non-Swaths file and fs2 the Swaths file; if a group
                        // holds two files of the same kind, the later one replaces the earlier.
                        IFeatureSet fs1 = null, fs2 = null;
                        int qtd = 0;
                        foreach (string result in group)
                        {
                            SHP shp = new SHP();
                            if (shp.Open(result))
                            {
                                if (Path.GetFileNameWithoutExtension(result).ToUpperInvariant() != "SWATHS")
                                {
                                    fs1 = shp.featureSet;
                                }
                                else
                                {
                                    fs2 = shp.featureSet;
                                }
                                qtd = qtd + 1;
                            }
                            else
                            {
                                this.progressBar.PerformStep();
                            }
                        }

                        // Exports when at least one of the two opened; the other argument may be
                        // null. The same pair is passed once for each output format.
                        if (fs1 != null | fs2 != null)
                        {
                            foreach (string formatoSaida in this.LFormatosOut)
                            {
                                JD.Exporta(fs1, fs2, formatoSaida);
                            }
                        }

                        // Progress for opened files is stepped only after the group's exports
                        // finish; failed opens were already stepped above.
                        for (int i = 0; i < qtd; i++)
                        {
                            this.progressBar.PerformStep();
                        }
                    }
                    break;

                //SHP genérico
                case Formatos.SHP_GENERICO:
                    // Client and farm are taken from the text boxes once; the folder-names option
                    // can overwrite them per file below.
                    Utils.CLIENTE = this.txtClient.Text; //"CLIENTE" alterado
                    Utils.FAZENDA = this.txtFarm.Text; //"FAZENDA" alterado

                    foreach (string result in this.lbItems.SelectedItems)
                    {
                        // Reset on every file because the previous iteration may have replaced
                        // TALHAO with a folder or file name.
                        Utils.TALHAO = this.txtField.Text; //"TALHAO" alterado

                        SHP shp = new SHP();
                        if (shp.Open(result) == false)
                        {
                            this.progressBar.PerformStep();
                        }
                        else
                        {
                            DirectoryInfo dir = new DirectoryInfo(result);
                            MainScreen.upFolder = dir.Parent.FullName;

                            // When checked, the folder names replace the typed values for this
                            // file wherever such a folder exists.
                            if (this.ckbCFFromDirectory.Checked)
                            {
                                // The null-conditional chain falls back to the typed text when the
                                // file is too shallow to have a grandparent or great-grandparent
                                // folder.
                                Utils.CLIENTE = dir.Parent.Parent?.Parent?.Name ?? this.txtClient.Text; //"CLIENTE" alterado
                                Utils.FAZENDA = dir.Parent.Parent?.Name ?? this.txtFarm.Text; //"FAZENDA" alterado
                                Utils.TALHAO = dir.Parent.Name; //"TALHAO" alterado
                            }

                            // Reached with an empty field only when txtField is blank and no
                            // folder name was used. Example: for C:\data\North\plot7.shp the file
                            // option gives plot7 and the folder option gives North.
                            if (String.IsNullOrEmpty(Utils.TALHAO))
                            {
                                if (this.rbFieldFolder.Checked)
                                {
                                    Utils.TALHAO = dir.Parent.Name; //"TALHAO" alterado novamente
                                }
                                else if (this.rbFieldFile.Checked)
                                {
                                    //Comando deixa só o ["ARQUIVO"] de ["ARQUIVO.SHP"]
                                    Utils.TALHAO = Path.GetFileNameWithoutExtension(result); //"TALHAO" alterado
                                }
                            }

                            foreach (string formatoSaida in this.LFormatosOut)
                            {
                                // Swaths go in as the second argument and anything else as the
                                // first, the same split as the Brimeto branch.
                                if (Path.GetFileNameWithoutExtension(result).ToUpperInvariant() != "SWATHS")
                                {
                                    JD.Exporta(shp.featureSet, null, formatoSaida);
                                }
                                else
                                {
                                    JD.Exporta(null, shp.featureSet, formatoSaida);
                                }
                            }

                            // One step per opened file, after all its output formats are written.
                            this.progressBar.PerformStep();
                        }
                    }
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Re-selecting a format discards earlier results and asks for a folder again; the -1 guard
        /// stops the reentrant call caused by clearing the selection on Cancel.
        /// </summary>
        private void lbFormat_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (this.lbFormat.SelectedIndex == -1) { return; }

            // Utils.LItems is replaced with a new empty list each time a format is picked.
            Utils.LItems = new List<string>();

            this.lbItems.Items.Clear();

            this.CFT_Enable_Disable(false);

            string selectedFolder = this.txtFolder.Text;
            if (String.IsNullOrEmpty(selectedFolder))
            {
                selectedFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            }
            selectedFolder += Path.DirectorySeparatorChar;

            VistaFolderBrowserDialog browseFolder = new VistaFolderBrowserDialog();

            browseFolder.Description = I18n.TXT("@CONVERTER_VISUAL_BROWSE");
            browseFolder.ShowNewFolderButton = true;
            browseFolder.UseDescriptionForTitle = true;


            System.Windows.Forms.DialogResult result = browseFolder.ShowDialog();

            if (result == DialogResult.Cancel)
            {
                // Clearing the selection raises this handler again, which returns at the first
                // check, and leaves Validations to report that no format is chosen.
                this.lbFormat.SelectedIndex = -1;
                return;
            }

            if (result == System.Windows.Forms.DialogResult.OK)
            {
                // Only an OK result updates the folder; the trailing separator matches the form of
                // selectedFolder used elsewhere.
                MainScreen.selectedFolder = browseFolder.SelectedPath + Path.DirectorySeparatorChar;
                this.txtFolder.Text = MainScreen.selectedFolder;
            }

            // Runs after any result other than Cancel, searching whatever selectedFolder holds at
            // that point.
            this.Browse_Formato();
        }

        private void ckbOutJD2630_CheckedChanged(object sender, EventArgs e)
        {
            // Each of the three output checkboxes rebuilds the whole list rather than adding or
            // removing one code.
            this.Seta_Formato_Out();
        }

        private void ckbOutJD1800_CheckedChanged(object sender, EventArgs e)
        {
            this.Seta_Formato_Out();
        }

        private void ckbOutJD2600_CheckedChanged(object sender, EventArgs e)
        {
            this.Seta_Formato_Out();
        }

        private void cbxSetup_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The combo's text, which is the subdirectory name, is what reaches Utils.setupJD.
            Utils.setupJD = this.cbxSetup.Text;
        }

        private void ckbCFFromDirectory_CheckedChanged(object sender, EventArgs e)
        {
            // Only the client and farm groups are disabled; the field group stays enabled while
            // folder names are used.
            if (ckbCFFromDirectory.Checked)
            {
                gbClient.Enabled = false;
                gbFarm.Enabled = false;
            }
            else
            {
                gbClient.Enabled = true;
                gbFarm.Enabled = true;
            }
        }

        protected override void Dispose(bool disposing)
        {
            // components is never assigned beyond null in this class, so only the base disposal
            // does work unless a container is added.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates and lays out the controls and wires their events. Defaults set here include the
        /// per-file option in the merge radio buttons, the folder option for field naming, a
        /// disabled setup combo and disabled name inputs. The constructor replaces many of these
        /// texts with localized ones afterwards.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(MainScreen));
            this.gbSourceFolder = new GroupBox();
            this.lbItems = new ListBox();
            this.txtFolder = new TextBox();
            this.gbConvert = new GroupBox();
            this.gbJD = new GroupBox();
            this.ckbOutJD2630 = new CheckBox();
            this.ckbOutJD2600 = new CheckBox();
            this.cbxSetup = new ComboBox();
            this.ckbOutJD1800 = new CheckBox();
            this.btnConvert = new Button();
            this.lbFormat = new ListBox();
            this.gbSourceFormat = new GroupBox();
            this.status = new StatusStrip();
            this.progressBar = new ToolStripProgressBar();
            this.rbMergeTrue = new RadioButton();
            this.rbMergeFalse = new RadioButton();
            this.gbClient = new GroupBox();
            this.txtClient = new TextBox();
            this.gbFarm = new GroupBox();
            this.txtFarm = new TextBox();
            this.gbField = new GroupBox();
            this.txtField = new TextBox();
            this.rbFieldFolder = new RadioButton();
            this.rbFieldFile = new RadioButton();
            this.ckbCFFromDirectory = new CheckBox();
            this.gb0 = new GroupBox();
            this.gbSourceFolder.SuspendLayout();
            this.gbConvert.SuspendLayout();
            this.gbJD.SuspendLayout();
            this.gbSourceFormat.SuspendLayout();
            this.status.SuspendLayout();
            this.gbClient.SuspendLayout();
            this.gbFarm.SuspendLayout();
            this.gbField.SuspendLayout();
            this.gb0.SuspendLayout();
            this.SuspendLayout();
            // 
            // gbSourceFolder
            // 
            this.gbSourceFolder.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.gbSourceFolder.Controls.Add(this.lbItems);
            this.gbSourceFolder.Controls.Add(this.txtFolder);
            this.gbSourceFolder.Location = new Point(288, 12);
            this.gbSourceFolder.Name = "gbSourceFolder";
            this.gbSourceFolder.Size = new Size(982, 465);
            this.gbSourceFolder.TabIndex = 2;
            this.gbSourceFolder.TabStop = false;
            this.gbSourceFolder.Text = "Source Folder";
            // 
            // lbItems
            // 
            this.lbItems.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.lbItems.FormattingEnabled = true;
            this.lbItems.HorizontalScrollbar = true;
            this.lbItems.ItemHeight = 16;
            this.lbItems.Location = new Point(6, 60);
            this.lbItems.Name = "lbItems";
            this.lbItems.SelectionMode = SelectionMode.MultiExtended;
            this.lbItems.Size = new Size(970, 388);
            this.lbItems.TabIndex = 5;
            // 
            // txtFolder
            // 
            this.txtFolder.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.txtFolder.Enabled = false;
            this.txtFolder.Location = new Point(6, 26);
            this.txtFolder.Name = "txtFolder";
            this.txtFolder.Size = new Size(970, 22);
            this.txtFolder.TabIndex = 3;
            // 
            // gbConvert
            // 
            this.gbConvert.Controls.Add(this.gbJD);
            this.gbConvert.Location = new Point(288, 496);
            this.gbConvert.Name = "gbConvert";
            this.gbConvert.Size = new Size(982, 108);
            this.gbConvert.TabIndex = 3;
            this.gbConvert.TabStop = false;
            this.gbConvert.Text = "Convert to";
            // 
            // gbJD
            // 
            this.gbJD.Controls.Add(this.ckbOutJD2630);
            this.gbJD.Controls.Add(this.ckbOutJD2600);
            this.gbJD.Controls.Add(this.cbxSetup);
            this.gbJD.Controls.Add(this.ckbOutJD1800);
            this.gbJD.Location = new Point(13, 21);
            this.gbJD.Name = "gbJD";
            this.gbJD.Size = new Size(276, 81);
            this.gbJD.TabIndex = 2;
            this.gbJD.TabStop = false;
            this.gbJD.Text = "RallaRia";
            // 
            // ckbOutJD2630
            // 
            this.ckbOutJD2630.AutoSize = true;
            this.ckbOutJD2630.Location = new Point(22, 24);
            this.ckbOutJD2630.Name = "ckbOutJD2630";
            this.ckbOutJD2630.Size = new Size(98, 21);
            this.ckbOutJD2630.TabIndex = 2;
            this.ckbOutJD2630.Text = "GS3_2630";
            this.ckbOutJD2630.UseVisualStyleBackColor = true;
            this.ckbOutJD2630.CheckedChanged += new EventHandler(this.ckbOutJD2630_CheckedChanged);
            // 
            // ckbOutJD2600
            // 
            this.ckbOutJD2600.AutoSize = true;
            this.ckbOutJD2600.Location = new Point(126, 24);
            this.ckbOutJD2600.Name = "ckbOutJD2600";
            this.ckbOutJD2600.Size = new Size(98, 21);
            this.ckbOutJD2600.TabIndex = 3;
            this.ckbOutJD2600.Text = "GS2_2600";
            this.ckbOutJD2600.UseVisualStyleBackColor = true;
            this.ckbOutJD2600.CheckedChanged += new EventHandler(this.ckbOutJD2600_CheckedChanged);
            // 
            // cbxSetup
            // 
            this.cbxSetup.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cbxSetup.Enabled = false;
            this.cbxSetup.FormattingEnabled = true;
            this.cbxSetup.Location = new Point(126, 49);
            this.cbxSetup.Name = "cbxSetup";
            this.cbxSetup.Size = new Size(127, 24);
            this.cbxSetup.TabIndex = 5;
            this.cbxSetup.SelectedIndexChanged += new EventHandler(this.cbxSetup_SelectedIndexChanged);
            // 
            // ckbOutJD1800
            // 
            this.ckbOutJD1800.AutoSize = true;
            this.ckbOutJD1800.Location = new Point(22, 49);
            this.ckbOutJD1800.Name = "ckbOutJD1800";
            this.ckbOutJD1800.Size = new Size(98, 21);
            this.ckbOutJD1800.TabIndex = 4;
            this.ckbOutJD1800.Text = "GS2_1800";
            this.ckbOutJD1800.UseVisualStyleBackColor = true;
            this.ckbOutJD1800.CheckedChanged += new EventHandler(this.ckbOutJD1800_CheckedChanged);
            // 
            // btnConvert
            // 
            this.btnConvert.Location = new Point(16, 566);
            this.btnConvert.Name = "btnConvert";
            this.btnConvert.Size = new Size(258, 31);
            this.btnConvert.TabIndex = 4;
            this.btnConvert.Text = "Convert";
            this.btnConvert.UseVisualStyleBackColor = true;
            this.btnConvert.Click += new EventHandler(this.btnConvert_Click);
            // 
            // lbFormat
            // 
            this.lbFormat.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            this.lbFormat.FormattingEnabled = true;
            this.lbFormat.ItemHeight = 16;
            this.lbFormat.Location = new Point(6, 25);
            this.lbFormat.Name = "lbFormat";
            this.lbFormat.Size = new Size(246, 164);
            this.lbFormat.TabIndex = 5;
            this.lbFormat.SelectedIndexChanged += new EventHandler(this.lbFormat_SelectedIndexChanged);
            // 
            // gbSourceFormat
            // 
            this.gbSourceFormat.Controls.Add(this.lbFormat);
            this.gbSourceFormat.Location = new Point(16, 12);
            this.gbSourceFormat.Name = "gbSourceFormat";
            this.gbSourceFormat.Size = new Size(258, 195);
            this.gbSourceFormat.TabIndex = 7;
            this.gbSourceFormat.TabStop = false;
            this.gbSourceFormat.Text = "Source Format";
            // 
            // status
            // 
            this.status.ImageScalingSize = new Size(20, 20);
            this.status.Items.AddRange(new ToolStripItem[] { this.progressBar });
            this.status.Location = new Point(0, 613);
            this.status.Name = "status";
            this.status.Size = new Size(1282, 26);
            this.status.TabIndex = 9;
            this.status.Text = "statusStrip1";
            // 
            // progressBar
            // 
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new Size(1260, 18);
            // 
            // rbMergeTrue
            // 
            this.rbMergeTrue.AutoSize = true;
            this.rbMergeTrue.Location = new Point(16, 530);
            this.rbMergeTrue.Name = "rbMergeTrue";
            this.rbMergeTrue.Size = new Size(260, 21);
            this.rbMergeTrue.TabIndex = 10;
            this.rbMergeTrue.Text = "Merge all files into a single data card";
            this.rbMergeTrue.UseVisualStyleBackColor = true;
            // 
            // rbMergeFalse
            // 
            this.rbMergeFalse.AutoSize = true;
            this.rbMergeFalse.Checked = true;
            this.rbMergeFalse.Location = new Point(16, 503);
            this.rbMergeFalse.Name = "rbMergeFalse";
            this.rbMergeFalse.Size = new Size(225, 21);
            this.rbMergeFalse.TabIndex = 10;
            this.rbMergeFalse.TabStop = true;
            this.rbMergeFalse.Text = "Create a data card for each file";
            this.rbMergeFalse.UseVisualStyleBackColor = true;
            // 
            // gbClient
            // 
            this.gbClient.Controls.Add(this.txtClient);
            this.gbClient.Location = new Point(6, 47);
            this.gbClient.Name = "gbClient";
            this.gbClient.Size = new Size(245, 54);
            this.gbClient.TabIndex = 0;
            this.gbClient.TabStop = false;
            this.gbClient.Text = "Client";
            // 
            // txtClient
            // 
            this.txtClient.Enabled = false;
            this.txtClient.Location = new Point(7, 22);
            this.txtClient.MaxLength = 20;
            this.txtClient.Name = "txtClient";
            this.txtClient.Size = new Size(232, 22);
            this.txtClient.TabIndex = 0;
            this.txtClient.Text = "Teltano";
            // 
            // gbFarm
            // 
            this.gbFarm.Controls.Add(this.txtFarm);
            this.gbFarm.Location = new Point(6, 107);
            this.gbFarm.Name = "gbFarm";
            this.gbFarm.Size = new Size(245, 56);
            this.gbFarm.TabIndex = 1;
            this.gbFarm.TabStop = false;
            this.gbFarm.Text = "Farm";
            // 
            // txtFarm
            // 
            this.txtFarm.Enabled = false;
            this.txtFarm.Location = new Point(7, 22);
            this.txtFarm.MaxLength = 20;
            this.txtFarm.Name = "txtFarm";
            this.txtFarm.Size = new Size(232, 22);
            this.txtFarm.TabIndex = 0;
            this.txtFarm.Text = "AgroCAD";
            // 
            // gbField
            // 
            this.gbField.Controls.Add(this.rbFieldFile);
            this.gbField.Controls.Add(this.rbFieldFolder);
            this.gbField.Controls.Add(this.txtField);
            this.gbField.Location = new Point(6, 169);
            this.gbField.Name = "gbField";
            this.gbField.Size = new Size(245, 116);
            this.gbField.TabIndex = 2;
            this.gbField.TabStop = false;
            this.gbField.Text = "Field";
            // 
            // txtField
            // 
            this.txtField.Enabled = false;
            this.txtField.Location = new Point(7, 22);
            this.txtField.MaxLength = 20;
            this.txtField.Name = "txtField";
            this.txtField.Size = new Size(232, 22);
            this.txtField.TabIndex = 0;
            // 
            // rbFieldFolder
            // 
            this.rbFieldFolder.AutoSize = true;
            this.rbFieldFolder.Checked = true;
            this.rbFieldFolder.Enabled = false;
            this.rbFieldFolder.Location = new Point(8, 54);
            this.rbFieldFolder.Name = "rbFieldFolder";
            this.rbFieldFolder.Size = new Size(216, 21);
            this.rbFieldFolder.TabIndex = 1;
            this.rbFieldFolder.TabStop = true;
            this.rbFieldFolder.Text = "FOLDER name as Field name";
            this.rbFieldFolder.UseVisualStyleBackColor = true;
            // 
            // rbFieldFile
            // 
            this.rbFieldFile.AutoSize = true;
            this.rbFieldFile.Enabled = false;
            this.rbFieldFile.Location = new Point(8, 81);
            this.rbFieldFile.Name = "rbFieldFile";
            this.rbFieldFile.Size = new Size(184, 21);
            this.rbFieldFile.TabIndex = 1;
            this.rbFieldFile.Text = "FILE name as field name";
            this.rbFieldFile.UseVisualStyleBackColor = true;
            // 
            // ckbCFFromDirectory
            // 
            this.ckbCFFromDirectory.AutoSize = true;
            this.ckbCFFromDirectory.Enabled = false;
            this.ckbCFFromDirectory.Location = new Point(8, 20);
            this.ckbCFFromDirectory.Name = "ckbCFFromDirectory";
            this.ckbCFFromDirectory.Size = new Size(161, 21);
            this.ckbCFFromDirectory.TabIndex = 3;
            this.ckbCFFromDirectory.Text = "Use FOLDER names";
            this.ckbCFFromDirectory.UseVisualStyleBackColor = true;
            this.ckbCFFromDirectory.CheckedChanged += new EventHandler(this.ckbCFFromDirectory_CheckedChanged);
            // 
            // gb0
            // 
            this.gb0.Controls.Add(this.ckbCFFromDirectory);
            this.gb0.Controls.Add(this.gbField);
            this.gb0.Controls.Add(this.gbFarm);
            this.gb0.Controls.Add(this.gbClient);
            this.gb0.Location = new Point(16, 206);
            this.gb0.Name = "gb0";
            this.gb0.Size = new Size(258, 291);
            this.gb0.TabIndex = 8;
            this.gb0.TabStop = false;
            // 
            // MainScreen
            // 
            this.AutoScaleDimensions = new SizeF(8F, 16F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(1282, 639);
            this.Controls.Add(this.rbMergeFalse);
            this.Controls.Add(this.rbMergeTrue);
            this.Controls.Add(this.status);
            this.Controls.Add(this.gb0);
            this.Controls.Add(this.btnConvert);
            this.Controls.Add(this.gbConvert);
            this.Controls.Add(this.gbSourceFolder);
            this.Controls.Add(this.gbSourceFormat);
            this.Icon = (Icon)resources.GetObject("$this.Icon");
            this.Name = "MainScreen";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "AgroCAD Format Converter";
            this.gbSourceFolder.ResumeLayout(false);
            this.gbSourceFolder.PerformLayout();
            this.gbConvert.ResumeLayout(false);
            this.gbJD.ResumeLayout(false);
            this.gbJD.PerformLayout();
            this.gbSourceFormat.ResumeLayout(false);
            this.status.ResumeLayout(false);
            this.status.PerformLayout();
            this.gbClient.ResumeLayout(false);
            this.gbClient.PerformLayout();
            this.gbFarm.ResumeLayout(false);
            this.gbFarm.PerformLayout();
            this.gbField.ResumeLayout(false);
            this.gbField.PerformLayout();
            this.gb0.ResumeLayout(false);
            this.gb0.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
    #endregion    
}
