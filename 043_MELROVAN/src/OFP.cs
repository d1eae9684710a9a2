/*
 * Lists parametric offset regions in a dialog and redraws their curves in the active drawing,
 * alongside commands that tag, colour, count and label polylines and points through extended data.
 * The grid is loaded from a semicolon file, and its buttons and edit events hand a row's
 * direction, distance, spacing and two hexadecimal handles to ofp, which offsets a lengthened copy
 * of one polyline and keeps the pieces between crossings with another. The static o_idCol holds
 * the entities last highlighted and OFPESPVERT the largest vertex gap of rebuilt curves.
 * Classifica_CFT writes the AGKEXPORT and AGKDATA strings that FilterXdata, tabcla and LBLCFT read
 * back.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Gis.Map;
using Autodesk.Gis.Map.ObjectData;
using Autodesk.AutoCAD.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using System.Text;
using System.Windows.Forms;
using System.Linq;

namespace MELROVAN
{
    
    /// <summary>
    /// Dialog form that also hosts the AutoCAD commands; the instance members drive the region
    /// grid, while most CommandMethod members are static and run against the active document
    /// without the dialog being shown.
    /// </summary>
    public class OFP: Form
    {
        private System.Windows.Forms.Button btnConfirma;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.GroupBox groupBox1;
        /// <summary>
        /// Progress within one region: ofp sets its maximum to the number of offset steps and moves
        /// it once per step.
        /// </summary>
        private System.Windows.Forms.ProgressBar barraPS;
        /// <summary>
        /// Progress across grid rows while the button and auto-update handlers redraw several
        /// regions one after another.
        /// </summary>
        private System.Windows.Forms.ProgressBar barraTO;
        private System.Windows.Forms.GroupBox groupBox2;
        /// <summary>
        /// Bound to the table built in OFP_Load; columns 1 to 7 hold the seven semicolon fields of
        /// each file line, and column 3 is the spacing that the handlers pass to ofp.
        /// </summary>
        private DataGridView dgRegioes;

        private System.ComponentModel.IContainer components;

        public static int ETAPA;
        /// <summary>
        /// Entities highlighted by the last HighLightObjects call, kept so the next call and the
        /// save button can unhighlight them; being static, it is replaced with an empty collection
        /// by OFP_Load for each new dialog.
        /// </summary>
        public static ObjectIdCollection o_idCol = new ObjectIdCollection();
        private Button btnCriar;
        private Button button1;
        private Button button2;
        private TextBox txtEsp;
        private Button btnAlterar;
        private CheckBox chkAutoUpd;
        private CheckBox chkZoom;
        private CheckBox chkDest;
        private GroupBox groupBox3;
        private Button button3;
        private Label lblDistVert;
        private NumericUpDown updwnDistVert;
        /// <summary>
        /// Largest distance allowed between consecutive vertices of the curve pieces ofp creates;
        /// the spinner writes it, controla_espacos_pline receives it, and being static it keeps its
        /// value between openings of the dialog in the same session.
        /// </summary>
        public static double OFPESPVERT = 5.0;
        public OFP()
        {
            // Builds the controls first, so the translated captions set below replace the default
            // texts instead of being overwritten by them.
            InitializeComponent();

            this.Text = AGK_Translation_Loader.I18n.TXT("@ofp_OFP");
            groupBox1.Text = AGK_Translation_Loader.I18n.TXT("@ofp_groupBox1");
            chkDest.Text = AGK_Translation_Loader.I18n.TXT("@ofp_chkDest");
            chkZoom.Text = AGK_Translation_Loader.I18n.TXT("@ofp_chkZoom");
            chkAutoUpd.Text = AGK_Translation_Loader.I18n.TXT("@ofp_chkAutoUpd");
            groupBox3.Text = AGK_Translation_Loader.I18n.TXT("@ofp_groupBox3");
            btnAlterar.Text = AGK_Translation_Loader.I18n.TXT("@ofp_btnAlterar");
            button3.Text = AGK_Translation_Loader.I18n.TXT("@ofp_button3");
            groupBox2.Text = AGK_Translation_Loader.I18n.TXT("@ofp_groupBox2");
            button2.Text = AGK_Translation_Loader.I18n.TXT("@ofp_button2");
            button1.Text = AGK_Translation_Loader.I18n.TXT("@ofp_button1");
            btnCriar.Text = AGK_Translation_Loader.I18n.TXT("@ofp_btnCriar");
            lblDistVert.Text = AGK_Translation_Loader.I18n.TXT("@ofp_lblDistVert");
        }

        /// <summary>
        /// Reads the first line of a transfer file as the path of a JSON file, deserializes that
        /// file into a FieldOperation and shows the key, value and unit of the first attribute of
        /// its first spatial entry. Nothing happens when either file is missing; an empty entry or
        /// attribute list makes the indexing throw, and no handler here catches it.
        /// </summary>
        [CommandMethod("CDAT")]
        public static void ConvertCoverage()
        {
            string aFile = "";
            if (File.Exists(@"c:\teltano\agrocad\data\ltransfer.txt".Replace('\\', Path.DirectorySeparatorChar)))
            {
                StreamReader sr = new StreamReader(@"c:\teltano\agrocad\data\ltransfer.txt");
                aFile = sr.ReadLine();
                sr.Close();
                if (File.Exists(aFile))
                {
                    string siapalta = File.ReadAllText(aFile);
                    // Newtonsoft.Json maps the JSON members onto FieldOperation by property name.
                    Teltano.FieldData.FieldOperation o = Newtonsoft.Json.JsonConvert.DeserializeObject<Teltano.FieldData.FieldOperation>(siapalta);
                    MessageBox.Show(o.SpatiaData[0].atts[0].key + " -- " + o.SpatiaData[0].atts[0].value + " -- " + o.SpatiaData[0].atts[0].unit);
                }
            }
        }

        /// <summary>
        /// Escape pressed with no modifier key sets DialogResult to Cancel and closes the form,
        /// which matters because ControlBox is off and the window has no close button; every key,
        /// Escape included, still goes to the base handler afterwards.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            if (Control.ModifierKeys == Keys.None)
            {
                if (keyData == Keys.Escape)
                {
                    this.DialogResult = DialogResult.Cancel;
                    this.Close();
                }
            }
            return base.ProcessDialogKey(keyData);
        }
        /// <summary>
        /// Builds the region table from agkpart.txt, binds it to the grid, leaves only the row
        /// number, spacing and area columns visible, and closes the dialog when the file holds no
        /// regions.
        /// </summary>
        private void OFP_Load(object sender, EventArgs e)
        {
            o_idCol = new ObjectIdCollection();


            System.Data.DataTable dtRegioes = new System.Data.DataTable();
            System.Data.DataTable dt = new System.Data.DataTable("Report");
            // Column order is fixed: index 0 is a running row number and indexes 1 to 7 take the
            // seven file fields in order; the click and selection handlers read cells 1 to 6 by
            // these positions, so reordering columns changes what they read.
            dt.Columns.Add(new System.Data.DataColumn("REGIÃO NRO"));
            dt.Columns.Add(new System.Data.DataColumn("DIR"));
            dt.Columns.Add(new System.Data.DataColumn("DIS"));
            dt.Columns.Add(new System.Data.DataColumn("OFFSET (m)"));
            dt.Columns.Add(new System.Data.DataColumn("RHA"));
            dt.Columns.Add(new System.Data.DataColumn("LHA"));
            dt.Columns.Add(new System.Data.DataColumn("HHA"));
            dt.Columns.Add(new System.Data.DataColumn("ÁREA (ha)"));
            System.Data.DataRow dr;
            string sLinha;
            string[] spLinha;
            int j = 1;

            // Each line must carry at least seven semicolon fields or the indexing below throws.
            // For example, the third line '1;100;2.5;1A3;1A4;1A5;12.3' becomes the row 3, 1, 100,
            // 2.5, 1A3, 1A4, 1A5, 12.3.
            using (StreamReader sr = new StreamReader(@"c:\teltano\agrocad\data\agkpart.txt"))
            {
                while ((sLinha = sr.ReadLine()) != null)
                {
                    spLinha = sLinha.Split(';');
                    dr = dt.NewRow();
                    dr[0] = j.ToString();
                    dr[1] = spLinha[0].ToString();
                    dr[2] = spLinha[1].ToString();
                    dr[3] = spLinha[2].ToString();
                    dr[4] = spLinha[3].ToString();
                    dr[5] = spLinha[4].ToString();
                    dr[6] = spLinha[5].ToString();
                    dr[7] = spLinha[6].ToString();
                    j++;
                    dt.Rows.Add(dr);
                }
                sr.Close();
            }

            dgRegioes.DataSource = dt;

            // Hides the direction, distance and the three handle columns; the cells stay in the
            // rows, so handlers can still read them by index.
            dgRegioes.Columns[1].Visible = false;
            dgRegioes.Columns[2].Visible = false;
            dgRegioes.Columns[4].Visible = false;
            dgRegioes.Columns[5].Visible = false;
            dgRegioes.Columns[6].Visible = false;

            // Tints the spacing column, the one visible column left editable, whose edits raise
            // CellValueChanged and can trigger a redraw.
            dgRegioes.Columns[3].DefaultCellStyle.BackColor = System.Drawing.Color.LightSeaGreen;

            dgRegioes.Columns[0].ReadOnly = true;
            dgRegioes.Columns[7].ReadOnly = true;

            // Shows the static spacing, so a value chosen in an earlier opening of the dialog
            // reappears.
            updwnDistVert.Value = Convert.ToDecimal(OFPESPVERT);

            // With at least one region, the spacing of the first selected row goes into the text
            // box and the spacing editor is enabled; this expects the grid to have a selected row
            // after binding.
            if (dgRegioes.Rows.Count > 0)
            {
                txtEsp.Text = dgRegioes.SelectedRows[0].Cells[3].Value.ToString();
                txtEsp.Enabled = true;
                btnAlterar.Enabled = true;
            }
            else
            {
                // No regions: the form is disabled, a message is shown and the dialog is closed
                // from inside Load.
                this.Enabled = false;
                System.Windows.Forms.MessageBox.Show("Não há regiões paramétricas definidas neste projeto.", "Curvas Paramétricas");
                this.Close();
                return;
            }
        }

        /// <summary>
        /// Writes one line per polyline on layer AGROCAD PLL to a file named at the prompt: its
        /// handle, start point X and Y, and its length with eight decimals, separated by
        /// semicolons. An exception inside the try prints a message and aborts the read-only
        /// transaction.
        /// </summary>
        [CommandMethod("k31911")]
        public static void RelParalelismo()
        {
            // Get the current document and database
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            Document doc = Application.DocumentManager.MdiActiveDocument;
            PromptStringOptions pso = new PromptStringOptions("Filename: ");
            string sFilename = doc.Editor.GetString(pso).StringResult;
            Editor ed = (Application.DocumentManager.MdiActiveDocument.Editor);
            // Start a transaction
            using (Transaction acTrans = acCurDb.TransactionManager.StartTransaction())
            {
                try
                {
                    // Group code 0 matches the entity type and 8 the layer, so only LWPOLYLINE
                    // entities on that exact layer are listed.
                    TypedValue[] filterlist = new TypedValue[2];
                    filterlist.SetValue(new TypedValue(0, "LWPOLYLINE"), 0);
                    filterlist.SetValue(new TypedValue(8, "AGROCAD PLL"), 1);


                    SelectionFilter filter = new SelectionFilter(filterlist);
                    PromptSelectionResult acSSPrompt;

                    acSSPrompt = ed.SelectAll(filter);

                    // If the prompt status is OK, objects were selected
                    if (acSSPrompt.Status == PromptStatus.OK)
                    {
                        SelectionSet acSSet = acSSPrompt.Value;
                        // Opened with append false, so an earlier report with the same name is
                        // replaced; no file is touched when nothing matches, because it is opened
                        // only after a successful selection.
                        using (System.IO.StreamWriter file = new System.IO.StreamWriter(sFilename, false))
                        {
                            Cursor.Current = Cursors.WaitCursor;

                            for (int i = 0; i < acSSet.Count; i++)
                            {
                                ObjectId acObjId = acSSet[i].ObjectId;

                                // Open the Entity for read
                                Entity acEnt = acTrans.GetObject(acObjId, OpenMode.ForRead) as Entity;
                                Polyline acPol = (Polyline)acEnt;
                                string Handle = acPol.Handle.ToString();
                                string XPositionPONTO1 = acPol.StartPoint.X.ToString();
                                string YPositionPONTO1 = acPol.StartPoint.Y.ToString();
                                string AREA = (acPol.Length).ToString();
                                // Coordinates use the default number format of the current culture
                                // while the length is fixed to eight decimal places; a length of
                                // 12.5 is written as 12.50000000.
                                file.WriteLine(
                                    Handle + ";" +
                                    XPositionPONTO1 + ";" +
                                    YPositionPONTO1 + ";" +
                                    (acPol.Length).ToString("0.00000000")
                                    );
                            }
                            file.Close();
                            Cursor.Current = Cursors.Default;
                            ed.WriteMessage("Report Finished.");
                        }
                        // The transaction only read objects, so committing it just ends it; it is
                        // reached only when the selection succeeded.
                        acTrans.Commit();
                    }
                }
                catch
                {
                    ed.WriteMessage("Could not Write Report File.");
                    acTrans.Abort();
                }
            }
        }
        /// <summary>
        /// Colours the polylines the user picks by length class, sets their width to 0.5, and
        /// appends one summary line for the run to CMP_REPORT.TXT. The prompts ask for an
        /// identifier, the class boundaries and the colour numbers, each list separated by
        /// semicolons.
        /// </summary>
        [CommandMethod("k614609")]
        public static void clacor()
        {
            // Get the current document and database
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            Document doc = Application.DocumentManager.MdiActiveDocument;
            
            Editor ed = (Application.DocumentManager.MdiActiveDocument.Editor);
            // Start a transaction
            using (Transaction acTrans = acCurDb.TransactionManager.StartTransaction())
            {
                try
                {
                    PromptStringOptions pso = new PromptStringOptions("NRO: ");
                    string e_nro = doc.Editor.GetString(pso).StringResult;
                    PromptStringOptions pso0 = new PromptStringOptions("Faixas: ");
                    string[] e_tam = doc.Editor.GetString(pso0).StringResult.Split(';');
                    PromptStringOptions pso1 = new PromptStringOptions("Cores: ");
                    string[] e_col = doc.Editor.GetString(pso1).StringResult.Split(';');

                    TypedValue[] filterlist = new TypedValue[1];
                    filterlist.SetValue(new TypedValue(0, "LWPOLYLINE"), 0);


                    SelectionFilter filter = new SelectionFilter(filterlist);
                    PromptSelectionResult acSSPrompt;

                    acSSPrompt = ed.GetSelection(filter);

                    // If the prompt status is OK, objects were selected
                    if (acSSPrompt.Status == PromptStatus.OK)
                    {
                        SelectionSet acSSet = acSSPrompt.Value;
                        using (System.IO.StreamWriter file = new System.IO.StreamWriter(@"c:\teltano\agrocad\data\CMP_REPORT.TXT", true))
                        {
                            Cursor.Current = Cursors.WaitCursor;
                            // One counter and one length total per boundary; slot k collects the
                            // band that starts at boundary k, and the last slot also receives any
                            // length that no band contains.
                            int[] total_int = new int[(e_tam.Length)];
                            double[] total_dobl = new double[(e_tam.Length)];

                            int total_val = 0;
                            double soma_val = 0;
                            for (int z = 0; z < e_tam.Length; z++)
                            {
                                total_int[z] = 0;
                                total_dobl[z] = 0;
                            }

                            for (int i = 0; i < acSSet.Count; i++)
                            {
                                ObjectId acObjId = acSSet[i].ObjectId;

                                // Open the Entity for write
                                Polyline acEnt = acTrans.GetObject(acObjId, OpenMode.ForWrite) as Polyline;
                                double comp_area = acEnt.Length;
                                string ksv = "";
                                int iosx = 0;
                                bool flag = false;
                                // Walks consecutive boundary pairs, with ksv holding the previous
                                // boundary and iosx the index of the band being tested. With
                                // boundaries 0;10;20 a length of 15 fails the 0 to 10 band, iosx
                                // becomes 1, and the 10 to 20 band matches, so it takes colour 1
                                // and slot 1. Bands include their lower end and exclude the upper
                                // one.
                                foreach (string e_ts in e_tam)
                                {
                                    if (ksv != "")
                                    {
                                        if (comp_area >= Convert.ToDouble(ksv) && comp_area < Convert.ToDouble(e_ts))
                                        {
                                            acEnt.ConstantWidth = 0.5;
                                            acEnt.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, Convert.ToInt16(e_col[iosx]));
                                            total_int[iosx] = total_int[iosx] + 1;
                                            total_dobl[iosx] = total_dobl[iosx] + comp_area;
                                            soma_val = soma_val + comp_area;
                                            total_val++;
                                            flag = true;
                                            break;
                                        }
                                        iosx++;
                                    }
                                    ksv = e_ts;
                                }
                                // No band matched: the length lies below the first boundary or at
                                // or above the last one, so it takes the last colour and the last
                                // slot. With a single boundary there is no band and every polyline
                                // ends here.
                                if (flag == false)
                                {
                                    acEnt.ConstantWidth = 0.5;
                                    acEnt.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, Convert.ToInt16(e_col.Last()));
                                    total_int[e_tam.Length - 1] = total_int[e_tam.Length - 1] + 1;
                                    total_dobl[e_tam.Length - 1] = total_dobl[e_tam.Length - 1] + comp_area;
                                    soma_val = soma_val + comp_area;
                                    total_val++;
                                }
                            }
                            string escrever = "";
                            string cpls;
                            double quad = 0;
                            double medi = 0;
                            // Builds seven fields per slot: colour, range label, count, share of
                            // the count in percent, mean length, total length and share of the
                            // total length in percent. The label reads 'b(i) - b(i+1)' for inner
                            // slots and '> b(last)' for the last one.
                            for (int i = 0; i < e_tam.Length; i++)
                            {
                                if (i < e_tam.Length - 1)
                                {
                                    cpls = e_tam[i] + " - " + e_tam[i + 1];
                                }
                                else
                                {
                                    cpls = "> " + e_tam[i];
                                }
                                if (total_int[i] != 0)
                                {
                                    // quad adds count times the square of the slot mean, so quad
                                    // divided by the total length is the length-weighted mean of
                                    // the slot means. Two slots holding lengths 4 and 6, then 20,
                                    // give quad 5 x 10 + 20 x 20 = 450, total 30, and 15 as
                                    // result.
                                    quad = quad + Convert.ToDouble(total_dobl[i] / total_int[i]) * Convert.ToDouble(total_dobl[i]);
                                    medi = Convert.ToDouble(total_dobl[i] / total_int[i]);
                                }
                                else
                                {

                                    medi = 0;
                                }
                                escrever = escrever + e_col[i] + ";" + cpls + ";" + total_int[i] + ";" + ((total_int[i] / Convert.ToDouble(total_val)) * 100) + ";" + (medi) + ";" + total_dobl[i] + ";" + ((total_dobl[i] / soma_val) * 100) + ";";
                            }
                            // Split yields at least one boundary, so the text is not empty here;
                            // the trailing semicolon left by the last group is removed before
                            // writing.
                            if (escrever != "")
                            {
                                escrever = escrever.Substring(0, escrever.Length - 1);
                                // The line starts with the identifier, the polyline count, the
                                // mean length, the total length and the weighted mean, followed by
                                // the slot groups.
                                file.WriteLine(
                                    e_nro + ";" + total_val + ";" + (soma_val / total_val) + ";" + soma_val + ";" + (quad / soma_val) + ";" + escrever
                                    );
                            }
                            file.Close();
                            Cursor.Current = Cursors.Default;
                        }
                        // Commits the new colours and widths; an exception anywhere inside the try
                        // prints a message and aborts the transaction, discarding those changes.
                        acTrans.Commit();
                    }
                }
                catch
                {
                    ed.WriteMessage("Could not Write Report File.");
                    acTrans.Abort();
                }
            }
        }

        /// <summary>
        /// Colours lwpolylines and points that carry AGKEXPORT data by tag, picking a colour from
        /// COLORS_CFF.txt, and can rewrite cft.txt with totals per tag. The FLAG prompt gives
        /// either a colour number or '-1' to pick the colour after those used by other tags; ULTIMO
        /// is the tag being coloured and ATUTAB 'S' requests the file.
        /// </summary>
        [CommandMethod("FXD")]
        public static void FilterXdata()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = Application.DocumentManager.MdiActiveDocument.Database;
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;

                    //------------------------------ CORES POSSIVEIS ---------------------

                    List<int> cores_possiveis = new List<int>();

                    // One colour number per line; a line that is not an integer throws. The eight
                    // loops below append the whole list eight times, so a position just past the
                    // file's length still lands on the sequence's first colour.
                    string[] cores_linhas = System.IO.File.ReadAllLines(@"C:\teltano\agrocad\config\COLORS_CFF.txt");

                    foreach (string linha_cor in cores_linhas)
                    {
                        cores_possiveis.Add(Convert.ToInt32(linha_cor));
                    }

                    foreach (string linha_cor in cores_linhas)
                    {
                        cores_possiveis.Add(Convert.ToInt32(linha_cor));
                    }

                    foreach (string linha_cor in cores_linhas)
                    {
                        cores_possiveis.Add(Convert.ToInt32(linha_cor));
                    }

                    foreach (string linha_cor in cores_linhas)
                    {
                        cores_possiveis.Add(Convert.ToInt32(linha_cor));
                    }

                    foreach (string linha_cor in cores_linhas)
                    {
                        cores_possiveis.Add(Convert.ToInt32(linha_cor));
                    }

                    foreach (string linha_cor in cores_linhas)
                    {
                        cores_possiveis.Add(Convert.ToInt32(linha_cor));
                    }
                    foreach (string linha_cor in cores_linhas)
                    {
                        cores_possiveis.Add(Convert.ToInt32(linha_cor));
                    }
                    foreach (string linha_cor in cores_linhas)
                    {
                        cores_possiveis.Add(Convert.ToInt32(linha_cor));
                    }

                    //------------------------------ SELEÇÃO DE ENTIDADES ---------------------

                    TypedValue[] filterlist = new TypedValue[5]{
                                    new TypedValue(-4, "<OR"),
                                    new TypedValue(0,"LWPOLYLINE"),new TypedValue(0,"POINT"),
                                    new TypedValue(-4,"OR>"),
                                    new TypedValue(1001, "AGKEXPORT") };

                    SelectionFilter filter = new SelectionFilter(filterlist);

                    PromptSelectionResult PSRT;
                    // SelectAll gathers every matching entity in the drawing for the colour scan,
                    // while GetSelection gathers the entities the user wants recoloured.
                    PromptSelectionResult PSRA = ed.SelectAll(filter);

                    PSRT = ed.GetSelection(filter);

                    if (PSRT.Status == PromptStatus.OK)
                    {
                        PromptStringOptions pso1 = new PromptStringOptions("FLAG: ");
                        string e_top = doc.Editor.GetString(pso1).StringResult;
                        PromptStringOptions pso2 = new PromptStringOptions("ULTIMO: ");
                        string e_uni = doc.Editor.GetString(pso2).StringResult;
                        PromptStringOptions pso3 = new PromptStringOptions("ATUTAB: ");
                        string e_sub = doc.Editor.GetString(pso3).StringResult;

                        RegAppTable rat = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForRead, false);

                        List<string> FLAGS = new List<string>();
                        List<int> Cores = new List<int>();
                        List<double> Comprimentos = new List<double>();
                        List<int> Qtdes = new List<int>();
                        int idxcor = -1;

                        SelectionSet SS = PSRT.Value;
                        //--- DEFINE AS FLAGS EXISTENTES E AS CORES
                        if (e_top == "-1")
                        {
                            if (PSRA.Status == PromptStatus.OK)
                            {
                                SelectionSet SCS = PSRA.Value;
                                for (int i = 0; i < SCS.Count; i++)
                                {
                                    ObjectId acObjId = SCS[i].ObjectId;
                                    if (acObjId.ObjectClass.Name != "AcDbPoint")
                                    {
                                        Polyline pl_atual = (Polyline)tr.GetObject(acObjId, OpenMode.ForRead);

                                        ResultBuffer acResBuf1 = pl_atual.GetXDataForApplication("AGKEXPORT");
                                        if (acResBuf1 != null)
                                        {
                                            // The tag is the second value of the AGKEXPORT buffer,
                                            // after the application name, with its last seven
                                            // characters cut off; for 'C1#F2#T3#05#BEX', the form
                                            // Classifica_CFT writes, that leaves 'C1#F2#T3'. A
                                            // value shorter than seven characters makes Substring
                                            // throw.
                                            string etix_t = ((string)(acResBuf1.AsArray())[1].Value).ToString();
                                            if (!FLAGS.Contains(etix_t.Substring(0, etix_t.Length - 7)) && etix_t.Substring(0, etix_t.Length - 7) != e_uni)
                                            {
                                                int idxcor_atual = cores_possiveis.IndexOf(pl_atual.ColorIndex);
                                                if (idxcor_atual < 0)
                                                {
                                                    idxcor_atual = 0;
                                                }
                                                if (idxcor_atual > idxcor)
                                                {
                                                    idxcor = idxcor_atual;
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        DBPoint pl_atual = (DBPoint)tr.GetObject(acObjId, OpenMode.ForRead);
                                        ResultBuffer acResBuf1 = pl_atual.GetXDataForApplication("AGKEXPORT");
                                        if (acResBuf1 != null)
                                        {
                                            string etix_t = ((string)(acResBuf1.AsArray())[1].Value).ToString();
                                            if (!FLAGS.Contains(etix_t.Substring(0, etix_t.Length - 7)) && etix_t.Substring(0, etix_t.Length - 7) != e_uni)
                                            {
                                                int idxcor_atual = cores_possiveis.IndexOf(pl_atual.ColorIndex);
                                                if (idxcor_atual < 0)
                                                {
                                                    idxcor_atual = 0;
                                                }

                                                if (idxcor_atual > idxcor)
                                                {
                                                    idxcor = idxcor_atual;
                                                }
                                            }
                                        }
                                    }
                                }
                                // Moves to the next position and wraps to 0 past the end; when no
                                // other tag was found idxcor is still -1, so ULTIMO gets the first
                                // colour.
                                if (idxcor + 1 > cores_possiveis.Count - 1)
                                {
                                    idxcor = 0;
                                }
                                else
                                {
                                    idxcor = idxcor + 1;
                                }
                                FLAGS.Add(e_uni);
                                Cores.Add(cores_possiveis[idxcor]);
                                Comprimentos.Add(0);
                                Qtdes.Add(0);

                                // Publishes the chosen colour number to Lisp as COREXISTE.
                                doc.SetLispSymbol("COREXISTE", (cores_possiveis[idxcor]));
                            }
                        }
                        else
                        {
                            // Any other FLAG value is read as a colour number; its first position
                            // in the list is used, or position 0 when it is absent, so an unknown
                            // colour falls back to the file's first colour. Text that is not an
                            // integer throws.
                            int idxcor_atual = cores_possiveis.IndexOf(Convert.ToInt32(e_top));
                            if (idxcor_atual < 0)
                            {
                                idxcor_atual = 0;
                            }
                            idxcor = idxcor_atual;
                            if (!FLAGS.Contains(e_uni))
                            {
                                FLAGS.Add(e_uni);
                                Cores.Add(cores_possiveis[idxcor]);
                                Comprimentos.Add(0);
                                Qtdes.Add(0);
                            }
                        }


                        // Recolouring happens only when AGKEXPORT is registered in the drawing.
                        // Each selected entity's tag must be ULTIMO, the one entry FLAGS gets
                        // above; another tag gives IndexOf -1, and indexing Cores with it throws.
                        if (rat.Has("AGKEXPORT"))
                        {
                            for (int i = 0; i < SS.Count; i++)
                            {
                                ObjectId acObjId = SS[i].ObjectId;
                                if (acObjId.ObjectClass.Name != "AcDbPoint")
                                {
                                    Polyline pl = (Polyline)tr.GetObject(acObjId, OpenMode.ForWrite);
                                    ResultBuffer acResBuf1 = pl.GetXDataForApplication("AGKEXPORT");
                                    if (acResBuf1 != null)
                                    {
                                        foreach (TypedValue XDV in acResBuf1.AsArray())
                                        {
                                            if (XDV.TypeCode == 1000)
                                            {
                                                string etix_t = ((string)(XDV.Value)).ToString();
                                                int IND = 0;
                                                string depsub = etix_t.Substring(0, etix_t.Length - 7);
                                                IND = FLAGS.IndexOf(depsub);
                                                pl.ColorIndex = Cores[IND];
                                                // Polylines add their vertex count and one to the
                                                // totals of their tag.
                                                Comprimentos[IND] += pl.NumberOfVertices;
                                                Qtdes[IND] += 1;
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    DBPoint pl = (DBPoint)tr.GetObject(acObjId, OpenMode.ForWrite);
                                    ResultBuffer acResBuf1 = pl.GetXDataForApplication("AGKEXPORT");
                                    if (acResBuf1 != null)
                                    {
                                        foreach (TypedValue XDV in acResBuf1.AsArray())
                                        {
                                            if (XDV.TypeCode == 1000)
                                            {
                                                string etix_t = ((string)(XDV.Value)).ToString();
                                                int IND = 0;
                                                string depsub = etix_t.Substring(0, etix_t.Length - 7);
                                                IND = FLAGS.IndexOf(depsub);
                                                pl.ColorIndex = Cores[IND];
                                                // Points take the tag colour but add nothing to the
                                                // vertex or entity totals.
                                                Comprimentos[IND] += 0;
                                                Qtdes[IND] += 0;
                                            }
                                        }
                                    }
                                }
                            }
                            // 'S' rewrites cft.txt with one line per tag: tag, entity count,
                            // vertex count, vertex count times res_esp and colour, joined by '#'
                            // and sorted as text.
                            if (e_sub == "S")
                            {
                                using (System.IO.StreamWriter file = new StreamWriter(@"C:\teltano\agrocad\data\cft.txt", false, Encoding.Default))
                                {
                                    List<string> pre_escreve = new List<string>();
                                    double res_esp = 0.00254;
                                    for (int z = 0; z < FLAGS.Count; z++)
                                    {
                                        pre_escreve.Add(FLAGS[z] + "#" + Qtdes[z] + "#" + Comprimentos[z].ToString("0") + "#" + (Comprimentos[z] * res_esp).ToString() + "#" + Cores[z].ToString("0"));
                                    }
                                    pre_escreve.Sort();
                                    for (int z = 0; z < pre_escreve.Count; z++)
                                    {
                                        file.WriteLine(pre_escreve[z]);
                                    }
                                    file.Close();
                                }
                            }
                        }
                    }
                    // Commits whenever the command gets this far, including when the user's
                    // selection failed and nothing changed.
                    tr.Commit();
                }
            }


        }

        /// <summary>
        /// Clears cft.txt, gives each distinct AGKEXPORT tag among all drawing polylines its own
        /// colour in sorted tag order, recolours the polylines and writes the tally file again. The
        /// file stays empty when no tagged polyline exists, since the first write truncates it
        /// before anything is read.
        /// </summary>
        [CommandMethod("TABCLA")]
        public static void tabcla()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = Application.DocumentManager.MdiActiveDocument.Database;
            using (StreamWriter file = new StreamWriter(@"C:\teltano\agrocad\data\cft.txt", false, Encoding.Default))
            {
                file.Close();
            }

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;

                //------------------------------ CORES POSSIVEIS ---------------------

                List<int> cores_possiveis = new List<int>();

                string[] cores_linhas = System.IO.File.ReadAllLines(@"C:\teltano\agrocad\config\COLORS_CFF.txt");

                foreach (string linha_cor in cores_linhas)
                {
                    cores_possiveis.Add(Convert.ToInt32(linha_cor));
                }

                // Each pass appends the list to itself and doubles it, so ten passes leave 1024
                // copies of the file's colours and consecutive positions cycle through them.
                for (int i = 0; i < 10; i++)
                {
                    cores_possiveis.AddRange(cores_possiveis);
                }

                //------------------------------ SELEÇÃO DE ENTIDADES ---------------------

                TypedValue[] filterlist = new TypedValue[2] {
                    new TypedValue(0, "LWPOLYLINE"),
                    new TypedValue(1001, "AGKEXPORT")
                    };

                SelectionFilter filter = new SelectionFilter(filterlist);
                PromptSelectionResult PSR;

                PSR = ed.SelectAll(filter);

                if (PSR.Status == PromptStatus.OK)
                {
                    RegAppTable rat = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForRead, false);

                    List<string> FLAGS = new List<string>();
                    List<int> Cores = new List<int>();
                    List<double> Comprimentos = new List<double>();
                    List<int> Qtdes = new List<int>();

                    int idxcor = -1;

                    SelectionSet SS = PSR.Value;

                    //--- DEFINE AS FLAGS EXISTENTES E AS CORES

                    for (int i = 0; i < SS.Count; i++)
                    {
                        ObjectId acObjId = SS[i].ObjectId;
                        Polyline pl_atual = (Polyline)tr.GetObject(acObjId, OpenMode.ForRead);
                        ResultBuffer acResBuf1 = pl_atual.GetXDataForApplication("AGKEXPORT");
                        if (acResBuf1 != null)
                        {
                            // Tags are upper-cased here, unlike in FilterXdata, so tags that
                            // differ only in case share a colour.
                            string etix_t = ((string)(acResBuf1.AsArray())[1].Value).ToString().ToUpper();
                            if (!FLAGS.Contains(etix_t.Substring(0, etix_t.Length - 7)))
                            {
                                FLAGS.Add(etix_t.Substring(0, etix_t.Length - 7));
                            }
                        }
                    }
                    // Sorting before assigning colours ties each tag's colour to its alphabetical
                    // rank: with file colours 1, 2, 3 and tags A, B, C, D they get 1, 2, 3 and 1.
                    FLAGS.Sort();

                    foreach (string FLAG in FLAGS)
                    {
                        if (idxcor > cores_possiveis.Count - 1)
                        {
                            idxcor = 0;
                        }
                        else
                        {
                            idxcor = idxcor + 1;
                        }
                        Cores.Add(cores_possiveis[idxcor]);
                        Comprimentos.Add(0);
                        Qtdes.Add(0);

                    }

                    // Polylines add their vertex count and one to their tag's totals; the tag is
                    // looked up in FLAGS, which the first pass filled from the same entities.
                    if (rat.Has("AGKEXPORT"))
                    {
                        for (int i = 0; i < SS.Count; i++)
                        {
                            ObjectId acObjId = SS[i].ObjectId;
                            Polyline pl = (Polyline)tr.GetObject(acObjId, OpenMode.ForWrite);
                            ResultBuffer acResBuf1 = pl.GetXDataForApplication("AGKEXPORT");
                            if (acResBuf1 != null)
                            {
                                foreach (TypedValue XDV in acResBuf1.AsArray())
                                {
                                    if (XDV.TypeCode == 1000)
                                    {
                                        string etix_t = ((string)(XDV.Value)).ToString().ToUpper();
                                        int IND = 0;
                                        string depsub = etix_t.Substring(0, etix_t.Length - 7);
                                        IND = FLAGS.IndexOf(depsub);
                                        pl.ColorIndex = Cores[IND];
                                        Comprimentos[IND] += pl.NumberOfVertices;
                                        Qtdes[IND] += 1;
                                    }
                                }
                            }
                        }



                        // Same line layout as in FilterXdata: tag#count#vertices#vertices times
                        // res_esp#colour, sorted as text.
                        using (StreamWriter file = new StreamWriter(@"C:\teltano\agrocad\data\cft.txt", false, Encoding.Default))
                        {

                            List<string> pre_escreve = new List<string>();
                            double res_esp = 0.00254;
                            for (int z = 0; z < FLAGS.Count; z++)
                            {
                                pre_escreve.Add(FLAGS[z] + "#" + Qtdes[z] + "#" + Comprimentos[z].ToString("0") + "#" + (Comprimentos[z] * res_esp).ToString() + "#" + Cores[z].ToString("0"));
                            }
                            pre_escreve.Sort();
                            for (int z = 0; z < pre_escreve.Count; z++)
                            {
                                file.WriteLine(pre_escreve[z]);
                            }
                            file.Close();
                        }

                    }
                }
                tr.Commit();
            }
        }

        /// <summary>
        /// Initial great-circle bearing from point A to point B, with X as longitude and Y as
        /// latitude in degrees, returned from 0 up to 360 clockwise from north. From (0,0) to (1,0)
        /// y is sin 1 degree and x is 0, giving 90; from (0,0) to (0,1) y is 0 and x is positive,
        /// giving 0.
        /// </summary>
        private static double CalculaRumo(double ptoAX, double ptoAY, double ptoBX, double ptoBY)
        {
            double y = Math.Cos(deg2rad(ptoBY)) * Math.Sin(deg2rad(ptoBX - ptoAX));
            double x = Math.Cos(deg2rad(ptoAY)) * Math.Sin(deg2rad(ptoBY)) - Math.Sin(deg2rad(ptoAY)) * Math.Cos(deg2rad(ptoBY)) * Math.Cos(deg2rad(ptoBX - ptoAX));
            // Adding 360 before the modulo maps negative Atan2 results, such as -90, to 270.
            return (rad2deg(Math.Atan2(y, x)) + 360) % 360;
        }
        private static double deg2rad(double deg)
        {
            return (deg * Math.PI) / 180.0;
        }
        private static double rad2deg(double rad)
        {
            return rad / Math.PI * 180.0;
        }

        #region ###############################LEITURA DE DADOS DE TABELA##############################################
        /// <summary>
        /// Returns the fields of the first object data record attached to the entity as strings:
        /// integers and reals through Convert.ToString, text as it is, points as 'x,y,z'. No
        /// record, or any exception, gives an empty list, so callers cannot tell the two apart. A
        /// field of another type empties the list gathered so far, and later fields are still
        /// appended after it.
        /// </summary>
        public static List<string> LeTabelaOD(Tables tables, ObjectId id, string nomeTabela)
        {
            Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;

            try
            {
                List<string> retorno1 = new List<string>();

                using (Records records = tables.GetObjectRecords(0, id, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, false))
                {
                    if (records.Count == 0)
                    {
                        return new List<string>();
                    }

                    Record rec = records[0];
                    Autodesk.Gis.Map.ObjectData.Table table = tables[nomeTabela];

                    int iVal;
                    double dVal;
                    string strVal = null;

                    for (int i = 0; i < rec.Count; i++)
                    {
                        string fieldName = table.FieldDefinitions[i].Name;
                        Autodesk.Gis.Map.Utilities.MapValue val = rec[i];
                        Autodesk.Gis.Map.Constants.DataType dType = val.Type;
                        switch (dType)
                        {
                            case Autodesk.Gis.Map.Constants.DataType.Integer:
                                iVal = val.Int32Value;
                                retorno1.Add(Convert.ToString(iVal));
                                break;
                            case Autodesk.Gis.Map.Constants.DataType.Real:
                                dVal = val.DoubleValue;
                                retorno1.Add(Convert.ToString(dVal));
                                break;
                            case Autodesk.Gis.Map.Constants.DataType.Character:
                                strVal = val.StrValue;
                                retorno1.Add(strVal);
                                break;

                            case Autodesk.Gis.Map.Constants.DataType.Point:
                                Point3d ptVal = val.Point;
                                double X = ptVal.X;
                                double Y = ptVal.Y;
                                double Z = ptVal.Z;
                                retorno1.Add(Convert.ToString(ptVal.X.ToString() + "," + ptVal.Y.ToString() + "," + ptVal.Z.ToString()));
                                break;

                            default:
                                retorno1 = new List<string>();
                                break;
                        }
                    }
                }

                return retorno1;
            }
            catch
            {
                return new List<string>();
            }
        }
        /// <summary>
        /// Asks for lwpolylines and passes each one's ObjectId, with the project's object data
        /// tables, to PARALELISMO.GetObjectDataInfo.
        /// </summary>
        [CommandMethod("ODL")]
        public static void ObjectDataList()
        {
            Autodesk.AutoCAD.EditorInput.Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            Tables OdTables1 = HostMapApplicationServices.Application.ActiveProject.ODTables;

            TypedValue[] filterlist = new TypedValue[1] {
                        new TypedValue((int)DxfCode.Start, "LWPOLYLINE")
                        };

            SelectionFilter filter = new SelectionFilter(filterlist);
            PromptSelectionResult PSR;
            PSR = ed.GetSelection(filter);

            // If the prompt status is OK, objects were selected
            if (PSR.Status == PromptStatus.OK)
            {
                SelectionSet SC = PSR.Value;
                for (int i = 0; i < SC.Count; i++)
                {
                    ObjectId Xdata_Item1 = SC[i].ObjectId;
                    List<string> valores = PARALELISMO.GetObjectDataInfo(OdTables1, Xdata_Item1);
                }
            }
        }
        #endregion

        #region #########-------------------- APLICAR MULTI-SELEÇÃO (ODT, UNI, TOPO, TALHAO, GLEBA) ----------------------############

        /// <summary>
        /// Applies Classifica_CFT to picked lwpolylines with settings typed as one '|'-separated
        /// string.
        /// </summary>
        [CommandMethod("k6478741")]
        public static void ApplyXData()
        {
            Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            Tables OdTables1 = HostMapApplicationServices.Application.ActiveProject.ODTables;

            TypedValue[] filterlist = new TypedValue[1] {
            new TypedValue((int)DxfCode.Start, "LWPOLYLINE")
            };

            SelectionFilter filter = new SelectionFilter(filterlist);
            PromptSelectionResult PSR;
            PSR = ed.GetSelection(filter);

            // If the prompt status is OK, objects were selected
            if (PSR.Status == PromptStatus.OK)
            {
                SelectionSet SCS = PSR.Value;
                PromptStringOptions pso1 = new PromptStringOptions("Operation: ");

                // The string needs twelve fields: the source code (D, B, T or L in Classifica_CFT)
                // then eleven integers in the order OPE_UNI, OPE_SUB, OPE_CLI, OPE_FAZ, OPE_TAL,
                // OPE_GLE, SUB_CLI, SUB_FAZ, SUB_TAL, SUB_GLE, MAPGLEBAS. For example
                // 'L|0|0|-1|-1|-1|-1|2|3|2|2|1' splits the layer name by widths. Fewer fields or a
                // non-integer throws, and nothing here catches it.
                string[] str1 = ed.GetString(pso1).StringResult.Split('|');
                string OPE_COD = str1[0]; int OPE_UNI = Convert.ToInt32(str1[1]), OPE_SUB = Convert.ToInt32(str1[2]), OPE_CLI = Convert.ToInt32(str1[3]), OPE_FAZ = Convert.ToInt32(str1[4]), OPE_TAL = Convert.ToInt32(str1[5]), OPE_GLE = Convert.ToInt32(str1[6]), SUB_CLI = Convert.ToInt32(str1[7]), SUB_FAZ = Convert.ToInt32(str1[8]), SUB_TAL = Convert.ToInt32(str1[9]), SUB_GLE = Convert.ToInt32(str1[10]), MAPGLEBAS = Convert.ToInt32(str1[11]);
                // An empty COMPLETO marks the top-level call, so fields are read from each
                // polyline's source.
                Classifica_CFT(SCS, OdTables1, "", OPE_COD, OPE_UNI, OPE_SUB, OPE_CLI, OPE_FAZ, OPE_TAL, OPE_GLE, SUB_CLI, SUB_FAZ, SUB_TAL, SUB_GLE, MAPGLEBAS);
            }
        }

        /// <summary>
        /// Writes an AGKEXPORT string 'client#farm#plot#number#kind' and an AGKDATA string ending
        /// in the area name onto each polyline of the set. A first pass collects, from the drawing
        /// entities the filter selects, pairs of area name and area number already in use, so names
        /// keep their numbers. With OPE_SUB 1 the polylines inside each boundary are classified by
        /// a nested call that passes the boundary's client#farm#plot as COMPLETO.
        /// </summary>
        public static void Classifica_CFT(SelectionSet acSSet, Tables tables, string COMPLETO, string OPE_COD, int OPE_UNI, int OPE_SUB, int OPE_CLI, int OPE_FAZ, int OPE_TAL, int OPE_GLE, int SUB_CLI, int SUB_FAZ, int SUB_TAL, int SUB_GLE, int MAPGLEBAS)
        {
            Editor acEd = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            Database acDb = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            List<List<string>> LEGI = new List<List<string>>();
            {
                using (Transaction tr = acDb.TransactionManager.StartTransaction())
                {
                    SelectionFilter filter = new SelectionFilter(new TypedValue[2] { new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"),
                                                                                     new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA") });

                    // The pairs are read from the entities in the drawing that the filter selects.
                    PromptSelectionResult todos = acEd.SelectAll(filter);
                    if (todos.Status == PromptStatus.OK)
                    {
                        for (int i = 0; i < todos.Value.Count; i++)
                        {
                            ObjectId acObjId = todos.Value[i].ObjectId;
                            Entity pl = (Entity)tr.GetObject(acObjId, OpenMode.ForRead);
                            // '00' is used when the entity lacks that buffer; the pair stored is
                            // (last '#' field of AGKDATA, fourth '#' field of AGKEXPORT).
                            string tx1 = "00";
                            ResultBuffer acResBuf1 = pl.GetXDataForApplication("AGKEXPORT");
                            if (acResBuf1 != null)
                            {
                                foreach (TypedValue XDV in acResBuf1.AsArray())
                                {
                                    if (XDV.TypeCode == 1000)
                                    {
                                        // Index 3 of the AGKEXPORT string is the area number this
                                        // method writes, so 'C1#F2#T3#05#BEX' gives '05'; fewer
                                        // than four fields throw.
                                        tx1 = ((string)(XDV.Value)).ToString().Split('#')[3];
                                    }
                                }
                                acResBuf1.Dispose();
                            }

                            string tx2 = "00";
                            acResBuf1 = pl.GetXDataForApplication("AGKDATA");
                            if (acResBuf1 != null)
                            {
                                foreach (TypedValue XDV in acResBuf1.AsArray())
                                {
                                    if (XDV.TypeCode == 1000)
                                    {
                                        // The last field of AGKDATA is the area name, so
                                        // '0#S#0#A1' gives 'A1'.
                                        tx2 = ((string)(XDV.Value)).ToString().Split('#').Last();
                                    }
                                }
                                acResBuf1.Dispose();
                            }
                            LEGI.Add(new List<string>() { tx2, tx1 });
                        }
                    }
                }
                // Backslashes in the inherited prefix become dashes before it goes into the
                // extended data.
                COMPLETO = COMPLETO.Replace('\\', '-');
                using (Transaction acTrans = acDb.TransactionManager.StartTransaction())
                {
                    string cpf_cli = "", cpf_fazenda = "", cpf_talhao = "", ext_area = "";
                    for (int i = 0; i < acSSet.Count; i++)
                    {
                        ObjectId acObjId = acSSet[i].ObjectId;

                        // Open the Entity for write
                        Polyline acEnt = acTrans.GetObject(acObjId, OpenMode.ForWrite) as Polyline;
                        string atualiza = "";
                        // Reset per polyline, so a nested call writes '00' as the area part.
                        ext_area = "00";
                        // Kind of polyline: ADA when open, BEX when closed at top level, HBE when
                        // closed inside a nested call.
                        string per = "ADA";
                        if (acEnt.Closed == true)
                        {
                            per = "BEX";
                        }
                        if (acEnt.Closed == true && COMPLETO != "")
                        {
                            per = "HBE";
                        }
                        #region #############-------CALCULA CAMPOS E ÁREA INTERNA------##############
                        string cpf_unico = "";

                        if (COMPLETO == "")
                        {
                            #region ###################################-------PEGA CAMPOS------###################################

                            // 'D' reads object data: with OPE_UNI at zero or above one field holds
                            // the whole code, otherwise four field indexes give client, farm, plot
                            // and area; no tables or no record blank all fields.
                            if (OPE_COD == "D")
                            {
                                if (tables.TablesCount > 0)
                                {
                                    List<string> valores = PARALELISMO.GetObjectDataInfo(tables, acObjId);
                                    if (valores.Count > 0)
                                    {
                                        if (OPE_UNI >= 0)
                                        {
                                            cpf_unico = valores[OPE_UNI];
                                        }
                                        else
                                        {
                                            cpf_cli = valores[OPE_CLI];
                                            cpf_fazenda = valores[OPE_FAZ];
                                            cpf_talhao = valores[OPE_TAL];
                                            ext_area = valores[OPE_GLE];
                                        }
                                    }
                                    else
                                    {
                                        cpf_unico = "";
                                        cpf_cli = "";
                                        cpf_fazenda = "";
                                        cpf_talhao = "";
                                        ext_area = "";
                                    }
                                }
                                else
                                {
                                    cpf_unico = "";
                                    cpf_cli = "";
                                    cpf_fazenda = "";
                                    cpf_talhao = "";
                                    ext_area = "";
                                }
                            }
                            // Builds a polygon 0.1 inside the boundary for the crossing
                            // selections: of the two offset curves at plus and minus 0.1, the one
                            // with the smaller area is kept. The polyline must produce at least
                            // one curve each way or the indexing throws.
                            if (OPE_SUB == 1 || OPE_COD == "B" || OPE_COD == "T")
                            {
                                DBObjectCollection dois_off = acEnt.GetOffsetCurves(0.1);
                                DBObjectCollection tres_off = acEnt.GetOffsetCurves(-0.100);
                                Polyline maior = dois_off[0] as Polyline;
                                Polyline menor = tres_off[0] as Polyline;
                                Polyline Polygon = menor;
                                if (maior.Area < menor.Area)
                                {
                                    Polygon = maior;
                                }
                                Point3dCollection PolyPoints = new Point3dCollection();
                                for (int j = 0; j < Polygon.NumberOfVertices; j++)
                                {
                                    PolyPoints.Add(Polygon.GetPoint3dAt(j));
                                }

                                // 'B' reads attributes, by their position, from the first block
                                // reference the inner polygon crosses or encloses; a failed or
                                // empty selection marks the fields CHECK.
                                if (OPE_COD == "B")
                                {
                                    PromptSelectionOptions pso = new PromptSelectionOptions();
                                    SelectionFilter filter = new SelectionFilter(new TypedValue[1] { new TypedValue((int)DxfCode.Start, RXClass.GetClass(typeof(BlockReference)).DxfName) });
                                    PromptSelectionResult acSSPrompt = acEd.SelectCrossingPolygon(PolyPoints, filter);
                                    if (acSSPrompt.Status == PromptStatus.OK)
                                    {
                                        if (acSSPrompt.Value.Count > 0)
                                        {
                                            BlockReference acBlkRef = (BlockReference)acTrans.GetObject(acSSPrompt.Value[0].ObjectId, OpenMode.ForRead);
                                            // Open the block table record
                                            BlockTableRecord acBlkTblRec = (BlockTableRecord)acTrans.GetObject(acBlkRef.BlockTableRecord, OpenMode.ForRead);
                                            AttributeCollection acAttCol = acBlkRef.AttributeCollection;
                                            if (OPE_UNI >= 0)
                                            {
                                                AttributeReference AR0 = (AttributeReference)acTrans.GetObject(acAttCol[OPE_UNI], OpenMode.ForRead);
                                                cpf_unico = AR0.TextString;
                                            }
                                            else
                                            {
                                                AttributeReference AR0 = (AttributeReference)acTrans.GetObject(acAttCol[OPE_CLI], OpenMode.ForRead);
                                                AttributeReference AR1 = (AttributeReference)acTrans.GetObject(acAttCol[OPE_FAZ], OpenMode.ForRead);
                                                AttributeReference AR2 = (AttributeReference)acTrans.GetObject(acAttCol[OPE_TAL], OpenMode.ForRead);
                                                AttributeReference AR3 = (AttributeReference)acTrans.GetObject(acAttCol[OPE_GLE], OpenMode.ForRead);
                                                cpf_cli = AR0.TextString; cpf_fazenda = AR1.TextString; cpf_talhao = AR2.TextString; ext_area = AR3.TextString;
                                            }
                                        }
                                        else
                                        {
                                            cpf_unico = ""; cpf_cli = "CHECK"; cpf_fazenda = "CHECK"; cpf_talhao = "CHECK"; ext_area = "CHECK";
                                        }
                                    }
                                    else
                                    {
                                        cpf_unico = ""; cpf_cli = "CHECK"; cpf_fazenda = "CHECK"; cpf_talhao = "CHECK"; ext_area = "CHECK";
                                    }
                                }

                                // 'T' takes the text of the first DBText inside or crossing the
                                // inner polygon as the whole code; a failed selection blanks it.
                                if (OPE_COD == "T")
                                {
                                    SelectionFilter filter = new SelectionFilter(new TypedValue[1] { new TypedValue((int)DxfCode.Start, RXClass.GetClass(typeof(DBText)).DxfName) });
                                    PromptSelectionResult acSSPrompt = acEd.SelectCrossingPolygon(PolyPoints, filter);
                                    if (acSSPrompt.Status == PromptStatus.OK)
                                    {
                                        if (acSSPrompt.Value.Count > 0)
                                        {
                                            DBText AR0 = (DBText)acTrans.GetObject(acSSPrompt.Value[0].ObjectId, OpenMode.ForRead, false, true);
                                            cpf_unico = AR0.TextString;
                                        }
                                    }
                                    else
                                    {
                                        cpf_unico = "";
                                    }
                                }

                                if (OPE_COD == "L")
                                {
                                    cpf_unico = acEnt.Layer;
                                }

                                // Splits the whole code by fixed widths. With SUB_CLI 2, SUB_FAZ
                                // 3, SUB_TAL 2 and SUB_GLE 2, 'AB123XY07' gives AB, 123, XY and
                                // 07; a code shorter than the first three widths marks all four
                                // parts CHECK.
                                if (OPE_UNI >= 0)
                                {
                                    if ((SUB_CLI + SUB_FAZ + SUB_TAL) <= cpf_unico.Length)
                                    {
                                        cpf_cli = cpf_unico.Substring(0, SUB_CLI);
                                        cpf_fazenda = cpf_unico.Substring(SUB_CLI, SUB_FAZ);
                                        cpf_talhao = cpf_unico.Substring(SUB_CLI + SUB_FAZ, SUB_TAL);
                                        ext_area = cpf_unico.Substring(SUB_CLI + SUB_FAZ + SUB_TAL, SUB_GLE);
                                    }
                                    else
                                    {
                                        cpf_cli = "CHECK"; cpf_fazenda = "CHECK"; cpf_talhao = "CHECK"; ext_area = "CHECK";
                                    }

                                }

                                // Builds a string from the fields here; the classification step
                                // further down sets atualiza again before anything is written.
                                ResultBuffer acResBuf1 = acEnt.GetXDataForApplication("AGKEXPORT");
                                if (acResBuf1 != null)
                                {
                                    foreach (TypedValue XDV in acResBuf1.AsArray())
                                    {
                                        if (XDV.TypeCode == 1000)
                                        {
                                            atualiza = ((string)(XDV.Value)).ToString();
                                            string[] enexi = atualiza.Split('#');
                                            atualiza = cpf_cli + "#" + cpf_fazenda + "#" + cpf_talhao + "#" + ext_area + "#" + Convert.ToString(enexi[3]);
                                        }
                                    }
                                }
                                else
                                {
                                    atualiza = cpf_cli + "#" + cpf_fazenda + "#" + cpf_talhao + "#" + ext_area + "#" + per;
                                }


                                // Nested step: the polylines crossing or inside the inner polygon
                                // are classified by a recursive call with this boundary's
                                // client#farm#plot as COMPLETO, so they get 'client#farm#plot#00'
                                // plus their own kind. The call runs before this boundary's own
                                // data is written and makes its own first pass and CLASS.ikla
                                // call.
                                if (OPE_SUB == 1)
                                {
                                    if (PolyPoints.Count > 1)
                                    {
                                        SelectionFilter filter = new SelectionFilter(new TypedValue[1] { new TypedValue((int)DxfCode.Start, RXClass.GetClass(typeof(Polyline)).DxfName) });
                                        PromptSelectionResult acSSPrompt = acEd.SelectCrossingPolygon(PolyPoints, filter);
                                        if (acSSPrompt.Status == PromptStatus.OK)
                                        {

                                            Classifica_CFT(acSSPrompt.Value, tables, cpf_cli + "#" + cpf_fazenda + "#" + cpf_talhao, OPE_COD, OPE_UNI, OPE_SUB, OPE_CLI, OPE_FAZ, OPE_TAL, OPE_GLE, SUB_CLI, SUB_FAZ, SUB_TAL, SUB_GLE, MAPGLEBAS);
                                        }
                                    }
                                }
                            }

                            #endregion

                            // 'L' uses the layer name as the whole code.
                            if (OPE_COD == "L")
                            {
                                cpf_unico = acEnt.Layer;
                            }

                            // Second fixed-width split; a code long enough for client, farm and
                            // plot but not for the area part gets '00' as area, so 'AB123XY' with
                            // the widths above gives AB, 123, XY and 00.
                            if (OPE_UNI >= 0)
                            {
                                if ((SUB_CLI + SUB_FAZ + SUB_TAL) <= cpf_unico.Length)
                                {
                                    cpf_cli = cpf_unico.Substring(0, SUB_CLI);
                                    cpf_fazenda = cpf_unico.Substring(SUB_CLI, SUB_FAZ);
                                    cpf_talhao = cpf_unico.Substring(SUB_CLI + SUB_FAZ, SUB_TAL);
                                    if ((SUB_CLI + SUB_FAZ + SUB_TAL + SUB_GLE) <= cpf_unico.Length)
                                    {
                                        ext_area = cpf_unico.Substring(SUB_CLI + SUB_FAZ + SUB_TAL, SUB_GLE);
                                    }
                                    else {
                                        ext_area = "00";
                                    }
                                }
                                else
                                {
                                    cpf_cli = "CHECK"; cpf_fazenda = "CHECK"; cpf_talhao = "CHECK"; ext_area = "CHECK";
                                }

                            }

                            string noext = "";

                            // MAPGLEBAS 1 numbers areas: a name already in LEGI, compared trimmed
                            // and case-insensitively, reuses its number, the last match winning; a
                            // new name gets one more than the largest numeric number, padded to
                            // two digits, and is added to LEGI so later polylines in this call
                            // reuse it. Numbers 00, 03 and 07 give 08; a largest of 9 gives 10; an
                            // empty LEGI gives 00.
                            if (MAPGLEBAS == 1)
                            {
                                int maior = -1;
                                noext = "";
                                foreach (List<string> item in LEGI)
                                {
                                    if (item[0].ToUpper().Trim() == ext_area.ToUpper().Trim())
                                    {
                                        noext = item[1];
                                    }
                                    try
                                    {
                                        // Numbers that are not integers are skipped by the empty
                                        // catch and leave the maximum unchanged.
                                        if (Convert.ToInt32(item[1]) > maior)
                                        {
                                            maior = Convert.ToInt32(item[1]);
                                        }
                                    }
                                    catch
                                    {

                                    }
                                }
                                if (noext == "")
                                {
                                    noext = (maior + 1).ToString("0");
                                    if (maior + 1 < 10)
                                    {
                                        noext = "0" + (maior + 1).ToString("0");
                                    }
                                    LEGI.Add(new List<string>() { ext_area, noext });
                                }
                            }
                            else
                            {
                                // Without area numbering the number is 00 and the area name
                                // becomes CURVA, or LIMITE EXTERNO for a BEX polyline.
                                noext = "00";
                                ext_area = "CURVA";
                                if (per == "BEX")
                                {
                                    ext_area = "LIMITE EXTERNO";
                                }
                            }
                            #region ####-----CLASSIFICA----####
                            // Both branches build the same 'client#farm#plot#number' string, so
                            // any existing AGKEXPORT value is replaced, not merged.
                            ResultBuffer acResBuf2 = acEnt.GetXDataForApplication("AGKEXPORT");
                            if (acResBuf2 != null)
                            {
                                foreach (TypedValue XDV in acResBuf2.AsArray())
                                {
                                    if (XDV.TypeCode == 1000)
                                    {
                                        atualiza = ((string)(XDV.Value)).ToString();
                                        string[] enexi = atualiza.Split('#');
                                        atualiza = cpf_cli + "#" + cpf_fazenda + "#" + cpf_talhao + "#" + noext;
                                    }
                                }
                            }
                            else
                            {
                                atualiza = cpf_cli + "#" + cpf_fazenda + "#" + cpf_talhao + "#" + noext;
                            }
                            #endregion
                        }
                        else
                        {

                            // Nested call: the inherited client#farm#plot plus the reset area
                            // part.
                            atualiza = COMPLETO + "#" + ext_area;
                        }
                        #endregion


                        // Each polyline's data is written in a transaction nested under acTrans,
                        // so it becomes permanent only when acTrans commits.
                        using (Transaction TR = acDoc.TransactionManager.StartTransaction())
                        {
                            // An application name must be in the RegApp table before extended data
                            // can use it. Assigning XData replaces only the data of the
                            // applications named in the buffer, so the AGKDATA write below keeps
                            // this AGKEXPORT data.
                            AddRegAppTableRecord("AGKEXPORT");
                            ResultBuffer acResBuf = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"),
                            new TypedValue((int)DxfCode.ExtendedDataAsciiString, atualiza + "#" + per));
                            acEnt.XData = acResBuf;
                            acResBuf.Dispose();


                            // AGKDATA ends with the area name; BEX polylines get an extra S field,
                            // for example '0#S#0#LIMITE EXTERNO' against '0#0#CURVA'.
                            string atualiza1 = "0#0#" + ext_area;
                            if (per == "BEX")
                            {
                                atualiza1 = "0#S#0#" + ext_area;
                            }
                            AddRegAppTableRecord("AGKDATA");
                            acResBuf = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                            new TypedValue((int)DxfCode.ExtendedDataAsciiString, atualiza1));
                            acEnt.XData = acResBuf;
                            acResBuf.Dispose();
                            TR.Commit();
                        }
                    }

                    acTrans.Commit();
                    // After the commit CLASS.ikla is called, once per call of this method, nested
                    // calls included.
                    CLASS.ikla();
                }
            }
        }

        #endregion

        #region #################------ FUNÇÃO PARA LER PROPRIEDADES E OS OBJETOS EM XDATA -------####################
        /// <summary>
        /// Prints each extended data value of a picked entity with its position and type code, or a
        /// message when it has none.
        /// </summary>
        [CommandMethod("GXD")]
        public static void GetXData()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;


            // Set the property options
            PromptEntityOptions peo = new PromptEntityOptions(
                "\nSelect entity: ");


            // Ask for the entity
            PromptEntityResult per = ed.GetEntity(peo);
            if (per.Status != PromptStatus.OK)
                return;

            // Start the transaction
            using (Transaction Tx = doc.TransactionManager.StartTransaction())
            {
                DBObject acEnt;
                acEnt = Tx.GetObject(per.ObjectId, OpenMode.ForRead);

                ResultBuffer rb = ((dynamic)acEnt).XData;

                if (rb == null)
                {
                    ed.WriteMessage("\nEntity does not have XData attached.");
                    return;
                }

                int count = 0;
                foreach (TypedValue tv in rb)
                {
                    ed.WriteMessage(
                      "\nTypedValue {0} - type: {1}, value: {2}",
                      count++, tv.TypeCode, tv.Value
                    );
                }
                rb.Dispose();

            }
        }
        /// <summary>
        /// Attaches a single test string under the application name TESTAPP to a picked entity,
        /// replacing any earlier TESTAPP data on it.
        /// </summary>
        [CommandMethod("SXD")]
        public static void SetXData()
        {
            Document doc =
              Application.DocumentManager.MdiActiveDocument;

            Editor ed = doc.Editor;

            // Set the property options
            PromptEntityOptions peo =
              new PromptEntityOptions(
                "\nSelect entity: "
              );

            // Ask for the entity
            PromptEntityResult per =
              ed.GetEntity(peo);

            if (per.Status != PromptStatus.OK)
                return;

            // Start the transaction

            using (Transaction tr =
              doc.TransactionManager.StartTransaction())
            {
                // Open the selected object for write
                DBObject obj =
                  tr.GetObject(
                    per.ObjectId,
                    OpenMode.ForWrite
                  );

                AddRegAppTableRecord("TESTAPP");

                ResultBuffer rb =
                  new ResultBuffer(
                    new TypedValue(
                      (int)DxfCode.ExtendedDataRegAppName,
                      "TESTAPP"
                    ),
                    new TypedValue(
                      (int)DxfCode.ExtendedDataAsciiString,
                      "This is a test string"
                    )
                  );



                obj.XData = rb;
                rb.Dispose();
                tr.Commit();
            }
        }

        /// <summary>
        /// Adds a RegApp table record for the name when it is missing; the table is upgraded to
        /// write only in that case. Called inside another transaction it runs nested, and the new
        /// record is kept only if the outer transaction commits.
        /// </summary>
        private static void AddRegAppTableRecord(string regAppName)
        {
            Document doc =
              Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            Database db = doc.Database;
            using (Transaction tr =
              doc.TransactionManager.StartTransaction())
            {
                RegAppTable rat =
                  (RegAppTable)tr.GetObject(
                    db.RegAppTableId,
                    OpenMode.ForRead,
                    false
                  );
                if (!rat.Has(regAppName))
                {
                    rat.UpgradeOpen();
                    RegAppTableRecord ratr =
                      new RegAppTableRecord();
                    ratr.Name = regAppName;
                    rat.Add(ratr);
                    tr.AddNewlyCreatedDBObject(ratr, true);
                }
                tr.Commit();
            }
        }

        #endregion

        /// <summary>
        /// Zooms to the given entities through PARALELISMO.ZoomObjects, removes the highlight from
        /// the previously stored set, highlights the new one and stores it in o_idCol. Entities
        /// that are not hatches are handled as polylines; another type throws, the empty catch
        /// swallows it, and o_idCol keeps the old set.
        /// </summary>
        public static void HighLightObjects(ObjectIdCollection idCol)
        {

            Document doc1 = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database mDb = doc1.Database;
            Editor mEd = doc1.Editor;

            using (Transaction acTrans = mDb.TransactionManager.StartTransaction())
            {
                try
                {
                    PARALELISMO.ZoomObjects(idCol);
                    for (int i = 0; i < o_idCol.Count; i++)
                    {
                        Entity ent = (Entity)acTrans.GetObject(o_idCol[i], OpenMode.ForRead);
                        if (ent.GetType().ToString() == "Autodesk.AutoCAD.DatabaseServices.Hatch")
                        {
                            (ent as Hatch).Unhighlight();
                        }
                        else
                        {
                            (ent as Polyline).Unhighlight();
                        }
                    }

                    for (int i = 0; i < idCol.Count; i++)
                    {
                        Entity ent = (Entity)acTrans.GetObject(idCol[i], OpenMode.ForRead);
                        if (ent.GetType().ToString() == "Autodesk.AutoCAD.DatabaseServices.Hatch")
                        {
                            (ent as Hatch).Highlight();
                        }
                        else
                        {
                            (ent as Polyline).Highlight();

                        }
                    }

                    // Stored only after all highlights succeed, so the next call or the save
                    // button unhighlights this set.
                    o_idCol = idCol;
                    acTrans.Commit();

                }
                catch
                {
                }
            }
        }

        #region ############-------------CONVERSOR DE DECIMAL PARA HEXADECIMAL E VICE VERSA -------------##############
        /// <summary>
        /// Reads a positive integer and stores its hexadecimal text in the Lisp variable HANTEMP;
        /// 419 becomes '1a3', in lowercase. The entered value is used without checking the prompt
        /// status.
        /// </summary>
        [CommandMethod("k876")]
        public static void dectohex()
        {
            Document doc =
              Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            PromptIntegerOptions pio1 = new PromptIntegerOptions("\nHandle: ");
            pio1.AllowNegative = false;
            pio1.AllowNone = false;
            pio1.AllowZero = false;
            pio1.AllowArbitraryInput = true;
            pio1.DefaultValue = 2;
            int amt = doc.Editor.GetInteger(pio1).Value;
            doc.SetLispSymbol("HANTEMP", Convert.ToString(amt, 16));
        }

        /// <summary>
        /// Parses the typed hexadecimal text and stores the number in the Lisp variable HANDEC;
        /// '1A3' gives 419. Text that is not hexadecimal throws FormatException.
        /// </summary>
        [CommandMethod("k673")]
        public static void hextodec()
        {
            Document doc =
              Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            PromptStringOptions pio1 = new PromptStringOptions("HANDLE: ");
            string id_t = doc.Editor.GetString(pio1).StringResult;
            doc.SetLispSymbol("HANDEC", (Convert.ToInt64(id_t, 16)));
        }
        #endregion

        /// <summary>
        /// Redraws one region from values typed at the prompts: DIR multiplies each offset
        /// distance, DIS is the total distance, ESP the step, HOR and HLI the hexadecimal handles
        /// of the polyline to offset and of the limit. As an instance command it runs ofp on an
        /// instance of this form, whose progress bar exists but need not be visible.
        /// </summary>
        [CommandMethod("k079")]
        public void recria_regiao()
        {
            Document doc =
              Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;

            PromptIntegerOptions pio1 = new PromptIntegerOptions("DIR: ");
            int id_t = doc.Editor.GetInteger(pio1).Value;
            PromptDoubleOptions pio2 = new PromptDoubleOptions("DIS: ");
            double dis_t = doc.Editor.GetDouble(pio2).Value;
            PromptDoubleOptions pio3 = new PromptDoubleOptions("ESP: ");
            double esp_t = doc.Editor.GetDouble(pio3).Value;
            PromptStringOptions pio4 = new PromptStringOptions("HOR: ");
            string hor_t = doc.Editor.GetString(pio4).StringResult;
            PromptStringOptions pio5 = new PromptStringOptions("HLI: ");
            string hli_t = doc.Editor.GetString(pio5).StringResult;


            ofp(id_t, dis_t, esp_t, hor_t, hli_t);
        }
        /// <summary>
        /// Adds points so no gap between consecutive output points exceeds esp: each segment is
        /// split into the fewest equal parts no longer than esp. A 12-unit segment with esp 5 gives
        /// 12/5 = 2.4, truncated to 2, raised to 3 because 10 &lt; 12, so points fall at 4 and 8
        /// before the end point; a 10-unit segment gives one point at 5; a zero-length one adds
        /// only its end point. Input must hold at least one point.
        /// </summary>
        public static Point2dCollection controla_espacos_pline(Point2dCollection VERTICES, double esp)
        {
            Point2dCollection RET = new Point2dCollection();
            int NUM_VERTICES = VERTICES.Count;

            double dis = 0;
            bool complete = false;

            RET.Add(VERTICES[0]);
            for (int x = 0; x < NUM_VERTICES - 1; x++)
            {
                Point2d pt0 = VERTICES[x];
                Point2d pt1 = VERTICES[x + 1];

                dis = Math.Sqrt(Math.Pow(pt1.X - pt0.X, 2) + Math.Pow(pt1.Y - pt0.Y, 2));
                double rad = Math.Atan2(pt1.Y - pt0.Y, pt1.X - pt0.X);

                int ide = (int)Math.Truncate(dis / esp);
                double aes = 0;
                if (((esp * ide) < dis) & (complete == false))
                {
                    ide = ide + 1;
                }
                aes = dis / ide;

                for (int i = 1; i < ide; i++)
                {
                    // PARALELISMO.PolarPoints is given the segment start, its angle and the
                    // distance aes times i.
                    RET.Add(PARALELISMO.PolarPoints(pt0, rad, aes * i));
                }

                RET.Add(pt1);

            }

            return RET;

        }

        /// <summary>
        /// Rebuilds one region's curves: the polyline at HOR is lengthened 1000 units at both ends
        /// and stored as a new curve, curves matched by the HLI filter are erased, then for each of
        /// trunc(DIS/ESP) steps the lengthened curve is offset by step times ESP times DIR, clipped
        /// between its crossings with the limit polyline at HLI, densified to OFPESPVERT and stored
        /// through PARALELISMO.CriaCurva. Any exception aborts the transaction.
        /// </summary>
        public void ofp(int DIR, double DIS, double ESP, string HOR, string HLI)
        {
            Document doc1 =
              Application.DocumentManager.MdiActiveDocument;
            Editor ed_1 = doc1.Editor;
            Database db_1 = doc1.Database;
            Transaction tr_1 = db_1.TransactionManager.StartTransaction();
            DocumentCollection dm1 = Application.DocumentManager;

            using (tr_1)
            {
                // Locks the document so the drawing can be modified when ofp runs from the form's
                // event handlers.
                doc1.LockDocument();
                // Layer name held in the Lisp variable NOM_LAY_PLANTIO; it is passed to every
                // CriaCurva call below.
                string NCP = ((string)doc1.GetLispSymbol("NOM_LAY_PLANTIO")).ToString();
                BlockTable bt1 =
                (BlockTable)tr_1.GetObject(db_1.BlockTableId,
                                         OpenMode.ForRead);

                BlockTableRecord btr1 =
                  (BlockTableRecord)tr_1.GetObject(
                                    bt1[BlockTableRecord.ModelSpace],
                                    OpenMode.ForWrite);
                try
                {
                    barraPS.Minimum = 0;
                    // Step count: DIS 100 with ESP 2.5 gives 40. ToUInt16 throws for a negative
                    // count or one above 65535, which the catch turns into an abort.
                    barraPS.Maximum = (int)Convert.ToUInt16(Math.Truncate(DIS / ESP));
                    barraPS.Value = 0;

                    // Handles are stored as hexadecimal text; the lookup throws when no object has
                    // that handle.
                    ObjectId horizonte_id = db_1.GetObjectId(false, new Handle(Convert.ToInt64(HOR, 16)), 0);
                    Polyline horizonte = (Polyline)tr_1.GetObject(horizonte_id, OpenMode.ForRead) as Polyline;
                    Point2dCollection puntos_existentes1 = new Point2dCollection();
                    // Angle from the second vertex towards the first, so the point 1000 units
                    // along it lengthens the curve backwards beyond its start. The polyline needs
                    // at least two vertices.
                    double nu = Math.Atan2(horizonte.GetPoint2dAt(0).Y - horizonte.GetPoint2dAt(1).Y, horizonte.GetPoint2dAt(0).X - horizonte.GetPoint2dAt(1).X);
                    Point2d pt0p = PARALELISMO.PolarPoints(horizonte.GetPoint2dAt(0), nu, (1000));
                    puntos_existentes1.Add(pt0p);
                    for (int i = 0; i < (horizonte.NumberOfVertices); i += 1)
                    {
                        puntos_existentes1.Add(horizonte.GetPoint2dAt(i));
                    }

                    // Direction of the last segment; the point 1000 units along it lengthens the
                    // curve beyond its end.
                    double ns = Math.Atan2(puntos_existentes1[puntos_existentes1.Count - 1].Y - puntos_existentes1[puntos_existentes1.Count - 2].Y, puntos_existentes1[puntos_existentes1.Count - 1].X - puntos_existentes1[puntos_existentes1.Count - 2].X);
                    Point2d ptn = PARALELISMO.PolarPoints(puntos_existentes1[puntos_existentes1.Count - 1], ns, 1000);

                    puntos_existentes1.Add(ptn);
                    // CriaCurva gets the lengthened point list, the layer name and the HLI handle
                    // as a number; the id it returns is the base of all offsets below.
                    ObjectId NEW_HORIZON = PARALELISMO.CriaCurva(puntos_existentes1, NCP, Convert.ToInt64(HLI, 16));

                    Polyline LIMITE1 = (Polyline)tr_1.GetObject(NEW_HORIZON, OpenMode.ForRead) as Polyline;

                    double contdis = 0;

                    Point3dCollection P3DC = new Point3dCollection();
                    Point3dCollection P3DC1 = new Point3dCollection();

                    ObjectId horizonte_meta = db_1.GetObjectId(false, new Handle(Convert.ToInt64(HLI, 16)), 0);

                    TypedValue[] filterlist = new TypedValue[2] {
                                    new TypedValue(0, "LWPOLYLINE"),
                                    new TypedValue(48, Convert.ToInt64(HLI, 16)) };

                    SelectionFilter filter = new SelectionFilter(filterlist);



                    // SelectAll gives a null Value when nothing matches, hence the null check
                    // before erasing.
                    SelectionSet SS = ed_1.SelectAll(filter).Value;

                    if (!(SS == null))
                    {
                        for (int a = 0; a < SS.GetObjectIds().Length; a++)
                        {
                            ((DBObject)tr_1.GetObject(SS.GetObjectIds()[a], OpenMode.ForWrite, true)).Erase();
                        }
                    }



                    // The limit polyline at HLI, against which each offset is clipped.
                    Polyline inter = (Polyline)tr_1.GetObject(horizonte_meta, OpenMode.ForRead) as Polyline;

                    // Each step offsets the lengthened curve by a growing distance: ESP 2.5 and
                    // DIR -1 give offsets -2.5, -5, -7.5 and so on.
                    for (int i = 0; i < Math.Truncate(DIS / ESP); i++)
                    {
                        contdis = contdis + ESP;
                        DBObjectCollection dbO = LIMITE1.GetOffsetCurves(contdis * DIR);

                        // Each offset curve is appended only so its crossings and parameters can
                        // be computed; it is erased after its pieces are made, so only the clipped
                        // pieces remain.
                        foreach (Entity eto in dbO)
                        {
                            btr1.AppendEntity(eto);
                            Polyline ent = (Polyline)tr_1.GetObject(eto.Id, OpenMode.ForRead);

                            P3DC = new Point3dCollection();
                            P3DC1 = new Point3dCollection();

                            // Crossings are computed with the offset curve extended; only points
                            // lying on the limit within 0.00001 are kept, and failures of that
                            // test are skipped.
                            ent.IntersectWith((Entity)inter, Intersect.ExtendThis, P3DC, IntPtr.Zero, IntPtr.Zero);
                            if (P3DC.Count > 1)
                            {
                                foreach (Point3d PT1 in P3DC)
                                {
                                    try
                                    {
                                        Point3d PT2 = inter.GetClosestPointTo(PT1, false);
                                        if (PT2.DistanceTo(PT1) < 0.00001)
                                        {
                                            double d1 = ent.GetParameterAtPoint(PT1);
                                            P3DC1.Add(PT1);
                                        }
                                    }
                                    catch
                                    {
                                    }
                                }
                            }

                            if (P3DC1.Count > 1)
                            {
                                // Kept points are taken in pairs, first with second, third with
                                // fourth; each pair bounds one piece made of the two points and
                                // the offset curve's vertices whose parameter lies strictly
                                // between theirs. An odd last point stays unpaired.
                                for (int iuy = 0; iuy < P3DC1.Count - 1; iuy += 2)
                                {
                                    Point2dCollection PDC1 = new Point2dCollection();
                                    double cd = ent.GetParameterAtPoint(P3DC1[iuy]);
                                    double cd1 = ent.GetParameterAtPoint(P3DC1[iuy + 1]);
                                    PDC1.Add(new Point2d(P3DC1[iuy].X, P3DC1[iuy].Y));
                                    for (int g = 0; g <= (ent.NumberOfVertices - 1); g++)
                                    {
                                        if (ent.GetParameterAtPoint(ent.GetPoint3dAt(g)) > cd & ent.GetParameterAtPoint(ent.GetPoint3dAt(g)) < cd1)
                                        {
                                            PDC1.Add(ent.GetPoint2dAt(g));
                                        }
                                    }
                                    PDC1.Add(new Point2d(P3DC1[iuy + 1].X, P3DC1[iuy + 1].Y));
                                    // Densifies the piece so no gap exceeds the spacing chosen in
                                    // the spinner.
                                    PDC1 = controla_espacos_pline(PDC1, OFP.OFPESPVERT);
                                    PARALELISMO.CriaCurva(PDC1, NCP, Convert.ToInt64(HLI, 16));
                                }
                            }

                            ent.Erase();
                            tr_1.AddNewlyCreatedDBObject(eto, true);

                        }

                        // Progress shows the zero-based step index and resets to 0 after the loop.
                        barraPS.Value = i;
                        barraPS.Update();

                    }
                    barraPS.Value = 0;
                    barraPS.Update();
                    tr_1.Commit();
                }
                catch
                {
                    tr_1.Abort();
                }

            }
            // Makes the document active again and repaints, so the new curves appear while the
            // dialog is open.
            dm1.MdiActiveDocument = doc1;
            doc1.Editor.UpdateScreen();
        }

        /// <summary>
        /// Writes the grid back to agkpart.txt in the order OFP_Load reads, cells 1 to 7 without
        /// the row number, so edited spacings persist; then queues the Lisp call, unhighlights the
        /// stored set and closes.
        /// </summary>
        private void Button1_Click(object sender, EventArgs e)
        {
            //CRIA O ARQUIVO E GRAVA OS PARAMETROS

            Document doc1 =
              Application.DocumentManager.MdiActiveDocument;
            Database db_1 = doc1.Database;
            Editor ed_1 = doc1.Editor;

            using (System.IO.StreamWriter file = new System.IO.StreamWriter(@"C:\teltano\agrocad\data\agkpart.txt", false, Encoding.Default))
            {
                for (int i = 0; i < dgRegioes.Rows.Count; i++)
                {
                    string linha = dgRegioes.Rows[i].Cells[1].Value.ToString() + ";" +
                    dgRegioes.Rows[i].Cells[2].Value.ToString() + ";" +
                    dgRegioes.Rows[i].Cells[3].Value.ToString() + ";" +
                    dgRegioes.Rows[i].Cells[4].Value.ToString() + ";" +
                    dgRegioes.Rows[i].Cells[5].Value.ToString() + ";" +
                    dgRegioes.Rows[i].Cells[6].Value.ToString() + ";" +
                    dgRegioes.Rows[i].Cells[7].Value.ToString();
                    file.WriteLine(linha);
                }

            file.Close();
                   // SendStringToExecute only queues the expression; it runs after control returns
                   // to AutoCAD.
                   doc1.SendStringToExecute("(agk_atu_params_regioes) ", false, true, false);

            }

            // Removes the highlight left by HighLightObjects; hatches and polylines are the types
            // expected in the set.
            using (Transaction tr_1 = db_1.TransactionManager.StartTransaction())
            {
                for (int i = 0; i < OFP.o_idCol.Count; i++)
                {
                    Entity ent = (Entity)tr_1.GetObject(OFP.o_idCol[i], OpenMode.ForRead);
                    if (ent.GetType().ToString() == "Autodesk.AutoCAD.DatabaseServices.Hatch")
                    {
                        (ent as Hatch).Unhighlight();
                    }
                    else
                    {
                        (ent as Polyline).Unhighlight();
                    }
                }
            }

            Close();
        }

        /// <summary>
        /// Redraws the selected regions one after another with ofp; the form is disabled meanwhile
        /// so the grid cannot be edited under the loop.
        /// </summary>
        private void Button2_Click(object sender, EventArgs e)
        {
            barraTO.Minimum = 0;
            barraTO.Maximum = dgRegioes.SelectedRows.Count;
            barraTO.Value = 0;
            Cursor.Current = Cursors.WaitCursor;
            this.Enabled = false;

            for (int i = 0; i < dgRegioes.SelectedRows.Count; i++)
            {
                barraTO.Value = barraTO.Value + 1;
                barraTO.Update();
                // Cells 1 to 5 hold direction, distance, spacing and the two handles; the
                // conversions throw on text that is not a number.
                int ide = Convert.ToInt16(dgRegioes.SelectedRows[i].Cells[1].Value.ToString());
                double dis = Convert.ToDouble(dgRegioes.SelectedRows[i].Cells[2].Value.ToString());
                double ess = Convert.ToDouble(dgRegioes.SelectedRows[i].Cells[3].Value.ToString());
                string hors = dgRegioes.SelectedRows[i].Cells[4].Value.ToString();
                string hlis = dgRegioes.SelectedRows[i].Cells[5].Value.ToString();

                ofp(ide, dis, ess, hors, hlis);


            }
            barraTO.Value = 0;
            barraTO.Update();
            this.Enabled = true;
            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Same as the selected-rows button but over every row, in grid order.
        /// </summary>
        private void BtnCriar_Click(object sender, EventArgs e)
        {
            barraTO.Minimum = 0;
            barraTO.Maximum = dgRegioes.Rows.Count;
            barraTO.Value = 0;
            Cursor.Current = Cursors.WaitCursor;
            this.Enabled = false;

            for (int i = 0; i < dgRegioes.Rows.Count; i++)
            {
                barraTO.Value = barraTO.Value + 1;
                barraTO.Update();
                int ide = Convert.ToInt16(dgRegioes.Rows[i].Cells[1].Value.ToString());
                double dis = Convert.ToDouble(dgRegioes.Rows[i].Cells[2].Value.ToString());
                double ess = Convert.ToDouble(dgRegioes.Rows[i].Cells[3].Value.ToString());
                string hors = dgRegioes.Rows[i].Cells[4].Value.ToString();
                string hlis = dgRegioes.Rows[i].Cells[5].Value.ToString();

                ofp(ide, dis, ess, hors, hlis);

            }
            barraTO.Value = 0;
            barraTO.Update();
            this.Enabled = true;
            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// With highlighting or zoom checked, collects the objects named by the handles in cells 5
        /// and 6 of the selected rows; they go to HighLightObjects, which also zooms to them, only
        /// when highlighting is checked.
        /// </summary>
        private void DgRegioes_SelectionChanged(object sender, EventArgs e)
        {
            Document doc1 =
            Application.DocumentManager.MdiActiveDocument;
            Database db = doc1.Database;

            doc1.Editor.UpdateScreen();

            ObjectIdCollection idc = new ObjectIdCollection();
            if (chkZoom.Checked | chkDest.Checked)
            {

                for (int i = 0; i < dgRegioes.SelectedRows.Count; i++)
                {
                    string HLI = dgRegioes.SelectedRows[i].Cells[5].Value.ToString();
                    string HOR = dgRegioes.SelectedRows[i].Cells[6].Value.ToString();
                    // The hexadecimal handle text must name an existing object in this drawing, or
                    // GetObjectId throws.
                    ObjectId acObjId_HOR = db.GetObjectId(false, new Handle(Convert.ToInt64(HLI, 16)), 0);
                    idc.Add(acObjId_HOR);
                    ObjectId acObjId_HLI = db.GetObjectId(false, new Handle(Convert.ToInt64(HOR, 16)), 0);
                    idc.Add(acObjId_HLI);

                }

                if (chkDest.Checked)
                {
                    HighLightObjects(idc);
                }

            }




        }

        /// <summary>
        /// Copies the first selected row's spacing into the text box and enables the spacing
        /// editor; at least one row must be selected.
        /// </summary>
        private void DgRegioes_MultiSelectChanged(object sender, EventArgs e)
        {
            txtEsp.Text = dgRegioes.SelectedRows[0].Cells[3].Value.ToString();
            txtEsp.Enabled = true;
            btnAlterar.Enabled = true;
        }

        /// <summary>
        /// Same as the multi-select handler, run on each cell click.
        /// </summary>
        private void DgRegioes_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            txtEsp.Text = dgRegioes.SelectedRows[0].Cells[3].Value.ToString();
            txtEsp.Enabled = true;
            btnAlterar.Enabled = true;
        }
        private void TxtEsp_TextChanged(object sender, EventArgs e)
        {

        }

        private void TxtEsp_Leave(object sender, EventArgs e)
        {


        }

        /// <summary>
        /// Writes the typed spacing, formatted with four decimals, into the spacing cell of each
        /// selected row; '2.5' becomes '2.5000' under a culture with a point separator. Text that
        /// does not parse leaves the grid unchanged. With auto-update on, each cell write raises
        /// CellValueChanged, which redraws all selected rows, so three selected rows are redrawn
        /// three times each.
        /// </summary>
        private void BtnAlterar_Click(object sender, EventArgs e)
        {
            try
            {
                for (int i = 0; i < dgRegioes.SelectedRows.Count; i++)
                {
                    dgRegioes.SelectedRows[i].Cells[3].Value = Convert.ToDouble(txtEsp.Text).ToString("0.0000");
                }
            }
            catch
            {

            }
        }

        private void DgRegioes_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {

        }

        private void DgRegioes_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
        }

        /// <summary>
        /// With auto-update on, any cell change redraws every selected row, not only the edited
        /// one; a failure re-enables the form and restores the cursor.
        /// </summary>
        private void DgRegioes_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                if (chkAutoUpd.Checked == true)
                {
                    barraTO.Minimum = 0;
                    barraTO.Maximum = dgRegioes.SelectedRows.Count;
                    barraTO.Value = 0;
                    Cursor.Current = Cursors.WaitCursor;
                    this.Enabled = false;

                    for (int i = 0; i < dgRegioes.SelectedRows.Count; i++)
                    {
                        barraTO.Value = barraTO.Value + 1;
                        barraTO.Update();
                        int ide = Convert.ToInt16(dgRegioes.SelectedRows[i].Cells[1].Value.ToString());
                        double dis = Convert.ToDouble(dgRegioes.SelectedRows[i].Cells[2].Value.ToString());
                        double ess = Convert.ToDouble(dgRegioes.SelectedRows[i].Cells[3].Value.ToString());
                        string hors = dgRegioes.SelectedRows[i].Cells[4].Value.ToString();
                        string hlis = dgRegioes.SelectedRows[i].Cells[5].Value.ToString();

                        ofp(ide, dis, ess, hors, hlis);


                    }
                    barraTO.Value = 0;
                    barraTO.Update();
                    this.Enabled = true;
                    Cursor.Current = Cursors.Default;
                }
            }
            catch
            {
                this.Enabled = true;
                Cursor.Current = Cursors.Default;
            }
        }

        /// <summary>
        /// Writes the typed spacing into every row in the default number format, without fixed
        /// decimals; like the selected-rows button it raises CellValueChanged once per row.
        /// </summary>
        private void Button3_Click(object sender, EventArgs e)
        {
            try
            {
                for (int i = 0; i < dgRegioes.Rows.Count; i++)
                {
                    dgRegioes.Rows[i].Cells[3].Value = Convert.ToDouble(txtEsp.Text).ToString();
                }
            }
            catch
            {

            }
        }

        private void DgRegioes_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {

        }

        /// <summary>
        /// Same collection and highlight rule as the selection handler, run when highlighting is
        /// switched.
        /// </summary>
        private void ChkDest_CheckedChanged(object sender, EventArgs e)
        {
            Document doc1 =
            Application.DocumentManager.MdiActiveDocument;
            Database db = doc1.Database;

            doc1.Editor.UpdateScreen();
            ObjectIdCollection idc = new ObjectIdCollection();
            idc.Clear();
            if (chkZoom.Checked | chkDest.Checked)
            {

                for (int i = 0; i < dgRegioes.SelectedRows.Count; i++)
                {

                    string HLI = dgRegioes.SelectedRows[i].Cells[5].Value.ToString();
                    string HOR = dgRegioes.SelectedRows[i].Cells[6].Value.ToString();
                    ObjectId acObjId_HOR = db.GetObjectId(false, new Handle(Convert.ToInt64(HLI, 16)), 0);
                    idc.Add(acObjId_HOR);
                    ObjectId acObjId_HLI = db.GetObjectId(false, new Handle(Convert.ToInt64(HOR, 16)), 0);
                    idc.Add(acObjId_HLI);

                }


                if (chkDest.Checked)
                {
                    HighLightObjects(idc);
                }

            }
        }

        /// <summary>
        /// Same collection and highlight rule as the other handlers; zoom alone does not call
        /// HighLightObjects.
        /// </summary>
        private void ChkZoom_CheckedChanged(object sender, EventArgs e)
        {
            Document doc1 =
            Application.DocumentManager.MdiActiveDocument;
            Database db = doc1.Database;

            doc1.Editor.UpdateScreen();


            ObjectIdCollection idc = new ObjectIdCollection();
            if (chkZoom.Checked | chkDest.Checked)
            {

                for (int i = 0; i < dgRegioes.SelectedRows.Count; i++)
                {
                    string HLI = dgRegioes.SelectedRows[i].Cells[5].Value.ToString();
                    string HOR = dgRegioes.SelectedRows[i].Cells[6].Value.ToString();
                    ObjectId acObjId_HOR = db.GetObjectId(false, new Handle(Convert.ToInt64(HLI, 16)), 0);
                    idc.Add(acObjId_HOR);
                    ObjectId acObjId_HLI = db.GetObjectId(false, new Handle(Convert.ToInt64(HOR, 16)), 0);
                    idc.Add(acObjId_HLI);

                }

                if (chkDest.Checked)
                {
                    HighLightObjects(idc);
                }

            }
        }

        private void ChkAutoUpd_CheckedChanged(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Stores the spinner value in the static spacing that ofp hands to controla_espacos_pline.
        /// </summary>
        private void updwnDistVert_ValueChanged(object sender, EventArgs e)
        {
            OFP.OFPESPVERT = Convert.ToDouble(updwnDistVert.Value);
        }

        /// <summary>
        /// Places one LBL_CFT block per client#farm#plot group at the average of the group's
        /// polyline vertices and point positions, with the three parts as attribute values. The
        /// user's selection must succeed, but the averages come from every matching entity in the
        /// drawing.
        /// </summary>
        [CommandMethod("k181677")]
        public static void LBLCFT()
        {
            Database db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
                TypedValue[] filterlist = new TypedValue[5]{
                                    new TypedValue(-4, "<OR"),
                                    new TypedValue(0,"LWPOLYLINE"),new TypedValue(0,"POINT"),
                                    new TypedValue(-4,"OR>"),
                                    new TypedValue(1001, "AGKEXPORT") };

                SelectionFilter filter = new SelectionFilter(filterlist);
                PromptSelectionResult PSRA = ed.SelectAll(filter);
                PromptSelectionResult PSRT = ed.GetSelection(filter);
                List<string> LABELS = new List<string>();
                List<List<double>> COORDS = new List<List<double>>();

                if (PSRT.Status == PromptStatus.OK)
                {
                    SelectionSet SCS = PSRT.Value;
                    if (PSRA.Status == PromptStatus.OK)
                    {
                        SelectionSet SCS1 = PSRA.Value;
                        for (int i = 0; i < SCS1.Count; i++)
                        {
                            ObjectId acObjId = SCS1[i].ObjectId;
                            if (acObjId.ObjectClass.Name != "AcDbPoint")
                            {
                                Polyline pl_atual = (Polyline)tr.GetObject(acObjId, OpenMode.ForRead);
                                ResultBuffer acResBuf1 = pl_atual.GetXDataForApplication("AGKEXPORT");
                                if (acResBuf1 != null)
                                {
                                    // The group key is the first three '#' fields of the second
                                    // buffer value, upper-cased, so 'c1#f2#t3#05#BEX' joins group
                                    // 'C1#F2#T3'. Fewer than three fields throw.
                                    string[] ssaf = (((string)((acResBuf1.AsArray())[1].Value)).ToString()).ToUpper().Split('#');
                                    string lbl_t = ssaf[0] + '#' + ssaf[1] + '#' + ssaf[2];
                                    int seq = 0;
                                    Point3d c = new Point3d(0, 0, 0);
                                    double sumx = 0;
                                    double sumy = 0;
                                    double sumz = 0;
                                    // Sums vertex X and Y and counts vertices in Z, so each group
                                    // accumulates coordinate totals and a vertex count.
                                    for (int k = 0; k < pl_atual.NumberOfVertices; k++)
                                    {
                                        sumx = sumx + pl_atual.GetPoint2dAt(k).X;
                                        sumy = sumy + pl_atual.GetPoint2dAt(k).Y;
                                        sumz = sumz + 1;
                                    }
                                    c = new Point3d(sumx, sumy, sumz);

                                    if (LABELS.Contains(lbl_t))
                                    {
                                        seq = LABELS.IndexOf(lbl_t);

                                        COORDS[seq][0] = COORDS[seq][0] + c.X;
                                        COORDS[seq][1] = COORDS[seq][1] + c.Y;
                                        COORDS[seq][2] = COORDS[seq][2] + c.Z;
                                    }
                                    else
                                    {
                                        LABELS.Add(lbl_t);
                                        COORDS.Add(new List<double>() { c.X, c.Y, c.Z });
                                    }
                                }
                                acResBuf1.Dispose();
                            }
                            else
                            {
                                DBPoint pl_atual = (DBPoint)tr.GetObject(acObjId, OpenMode.ForRead);
                                ResultBuffer acResBuf1 = pl_atual.GetXDataForApplication("AGKEXPORT");
                                if (acResBuf1 != null)
                                {
                                    string[] ssaf = (((string)((acResBuf1.AsArray())[1].Value)).ToString()).ToUpper().Split('#');
                                    string lbl_t = ssaf[0] + '#' + ssaf[1] + '#' + ssaf[2];
                                    int seq = 0;
                                    // A point counts as one vertex: its X and Y with a count of 1.
                                    Point3d c = pl_atual.Position;
                                    Point3d d = new Point3d(c.X, c.Y, 1);

                                    if (LABELS.Contains(lbl_t))
                                    {
                                        seq = LABELS.IndexOf(lbl_t);

                                        COORDS[seq][0] = COORDS[seq][0] + d.X;
                                        COORDS[seq][1] = COORDS[seq][1] + d.Y;
                                        COORDS[seq][2] = COORDS[seq][2] + d.Z;
                                    }
                                    else
                                    {
                                        LABELS.Add(lbl_t);
                                        COORDS.Add(new List<double>() { d.X, d.Y, d.Z });
                                    }
                                }
                                acResBuf1.Dispose();
                            }
                        }
                    }
                }
                tr.Commit();
                // Divides the summed coordinates by the vertex count: a square
                // (0,0),(10,0),(10,10),(0,10) sums 20, 20 and 4, a point at (5,5) adds 5, 5 and 1,
                // and the label goes to (5,5).
                for (int z = 0; z < LABELS.Count; z++)
                {
                    double xm = COORDS[z][0] / COORDS[z][2];
                    double ym = COORDS[z][1] / COORDS[z][2];
                    Insere_Bloco_CFT(new Point3d(xm, ym, 0), LABELS[z].Split('#'));
                }
            }
        }
        /// <summary>
        /// Inserts a reference to the block definition LBL_CFT in model space at the point and
        /// fills its non-constant attributes, in definition order, with CFT[0], CFT[1] and so on.
        /// The block must exist in the drawing and CFT needs one value per such attribute.
        /// </summary>
        public static void Insere_Bloco_CFT(Point3d point, string[] CFT)
        {
            Database tDb = HostApplicationServices.WorkingDatabase;
            using (Transaction acTrans = tDb.TransactionManager.StartTransaction())
            {
                string NameOfBlockToImport = "LBL_CFT";
                ObjectId blkRecId = ObjectId.Null;
                BlockTable acBlkTbl;
                BlockTableRecord acBlkTblRec;
                // ObjectId.GetObject opens objects through the top transaction, which is acTrans
                // here.
                acBlkTbl = tDb.BlockTableId.GetObject(OpenMode.ForRead) as BlockTable;
                blkRecId = acBlkTbl[NameOfBlockToImport];

                BlockTableRecord blkRec;
                blkRec = blkRecId.GetObject(OpenMode.ForRead) as BlockTableRecord;
                blkRecId = acBlkTbl[BlockTableRecord.ModelSpace];

                acBlkTblRec = blkRecId.GetObject(OpenMode.ForWrite) as BlockTableRecord;
                using (BlockReference acBlkRef = new BlockReference(point, blkRec.ObjectId))
                {
                    acBlkTblRec.AppendEntity(acBlkRef);
                    acTrans.AddNewlyCreatedDBObject(acBlkRef, true);
                    int ii = 0;
                    foreach (ObjectId attId in blkRec)
                    {
                        AttributeDefinition attDef = attId.GetObject(OpenMode.ForRead) as AttributeDefinition;

                        if (null != attDef && !attDef.Constant)
                        {
                            using (AttributeReference ar = new AttributeReference())
                            {
                                // Takes position, style and tag from the definition, transformed
                                // by the reference's block transform.
                                ar.SetAttributeFromBlock(attDef, acBlkRef.BlockTransform);
                                ar.TextString = CFT[ii];
                                acBlkRef.AttributeCollection.AppendAttribute(ar);
                                acTrans.AddNewlyCreatedDBObject(ar, true);
                                ii = ii + 1;
                            }
                        }
                    }
                }
                acTrans.Commit();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Creates and lays out the controls and wires the grid, button, check box and spinner
        /// events to the handlers above; the captions given here are replaced by translated texts
        /// in the constructor.
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle8 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle9 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OFP));
            this.dgRegioes = new System.Windows.Forms.DataGridView();
            this.btnCriar = new System.Windows.Forms.Button();
            this.button1 = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.txtEsp = new System.Windows.Forms.TextBox();
            this.btnAlterar = new System.Windows.Forms.Button();
            this.chkAutoUpd = new System.Windows.Forms.CheckBox();
            this.chkZoom = new System.Windows.Forms.CheckBox();
            this.chkDest = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.lblDistVert = new System.Windows.Forms.Label();
            this.updwnDistVert = new System.Windows.Forms.NumericUpDown();
            this.barraPS = new System.Windows.Forms.ProgressBar();
            this.barraTO = new System.Windows.Forms.ProgressBar();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.button3 = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.dgRegioes)).BeginInit();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.updwnDistVert)).BeginInit();
            this.groupBox3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // dgRegioes
            // 
            this.dgRegioes.AllowUserToAddRows = false;
            this.dgRegioes.AllowUserToDeleteRows = false;
            this.dgRegioes.AllowUserToResizeRows = false;
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle7.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgRegioes.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle7;
            this.dgRegioes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgRegioes.Location = new System.Drawing.Point(12, 115);
            this.dgRegioes.Name = "dgRegioes";
            dataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle8.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.SeaGreen;
            dataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgRegioes.RowHeadersDefaultCellStyle = dataGridViewCellStyle8;
            this.dgRegioes.RowHeadersVisible = false;
            this.dgRegioes.RowHeadersWidth = 51;
            dataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle9.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.dgRegioes.RowsDefaultCellStyle = dataGridViewCellStyle9;
            this.dgRegioes.RowTemplate.Height = 24;
            this.dgRegioes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgRegioes.Size = new System.Drawing.Size(373, 171);
            this.dgRegioes.TabIndex = 0;
            this.dgRegioes.MultiSelectChanged += new System.EventHandler(this.DgRegioes_MultiSelectChanged);
            this.dgRegioes.CellBeginEdit += new System.Windows.Forms.DataGridViewCellCancelEventHandler(this.DgRegioes_CellBeginEdit);
            this.dgRegioes.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.DgRegioes_CellContentClick);
            this.dgRegioes.CellEndEdit += new System.Windows.Forms.DataGridViewCellEventHandler(this.DgRegioes_CellEndEdit);
            this.dgRegioes.CellMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.DgRegioes_CellMouseClick);
            this.dgRegioes.CellValueChanged += new System.Windows.Forms.DataGridViewCellEventHandler(this.DgRegioes_CellValueChanged);
            this.dgRegioes.SelectionChanged += new System.EventHandler(this.DgRegioes_SelectionChanged);
            // 
            // btnCriar
            // 
            this.btnCriar.Location = new System.Drawing.Point(192, 31);
            this.btnCriar.Name = "btnCriar";
            this.btnCriar.Size = new System.Drawing.Size(167, 44);
            this.btnCriar.TabIndex = 1;
            this.btnCriar.Text = "TODAS";
            this.btnCriar.UseVisualStyleBackColor = true;
            this.btnCriar.Click += new System.EventHandler(this.BtnCriar_Click);
            // 
            // button1
            // 
            this.button1.Location = new System.Drawing.Point(28, 551);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(343, 44);
            this.button1.TabIndex = 2;
            this.button1.Text = "GRAVAR PARÂMETROS E SAIR";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.Button1_Click);
            // 
            // button2
            // 
            this.button2.Location = new System.Drawing.Point(16, 31);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(170, 44);
            this.button2.TabIndex = 4;
            this.button2.Text = "SELECIONADAS";
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new System.EventHandler(this.Button2_Click);
            // 
            // txtEsp
            // 
            this.txtEsp.Enabled = false;
            this.txtEsp.Font = new System.Drawing.Font("Microsoft Sans Serif", 13.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtEsp.Location = new System.Drawing.Point(16, 31);
            this.txtEsp.Name = "txtEsp";
            this.txtEsp.Size = new System.Drawing.Size(86, 34);
            this.txtEsp.TabIndex = 6;
            this.txtEsp.TextChanged += new System.EventHandler(this.TxtEsp_TextChanged);
            this.txtEsp.Leave += new System.EventHandler(this.TxtEsp_Leave);
            // 
            // btnAlterar
            // 
            this.btnAlterar.Enabled = false;
            this.btnAlterar.Location = new System.Drawing.Point(108, 31);
            this.btnAlterar.Name = "btnAlterar";
            this.btnAlterar.Size = new System.Drawing.Size(159, 34);
            this.btnAlterar.TabIndex = 7;
            this.btnAlterar.Text = "das Seleciondas";
            this.btnAlterar.UseVisualStyleBackColor = true;
            this.btnAlterar.Click += new System.EventHandler(this.BtnAlterar_Click);
            // 
            // chkAutoUpd
            // 
            this.chkAutoUpd.AutoSize = true;
            this.chkAutoUpd.Location = new System.Drawing.Point(151, 30);
            this.chkAutoUpd.Name = "chkAutoUpd";
            this.chkAutoUpd.Size = new System.Drawing.Size(104, 20);
            this.chkAutoUpd.TabIndex = 8;
            this.chkAutoUpd.Text = "Redesenhar";
            this.chkAutoUpd.UseVisualStyleBackColor = true;
            this.chkAutoUpd.CheckedChanged += new System.EventHandler(this.ChkAutoUpd_CheckedChanged);
            // 
            // chkZoom
            // 
            this.chkZoom.AutoSize = true;
            this.chkZoom.Location = new System.Drawing.Point(390, 49);
            this.chkZoom.Name = "chkZoom";
            this.chkZoom.Size = new System.Drawing.Size(92, 20);
            this.chkZoom.TabIndex = 9;
            this.chkZoom.Text = "Enquadrar";
            this.chkZoom.UseVisualStyleBackColor = true;
            this.chkZoom.Visible = false;
            this.chkZoom.CheckedChanged += new System.EventHandler(this.ChkZoom_CheckedChanged);
            // 
            // chkDest
            // 
            this.chkDest.AutoSize = true;
            this.chkDest.Location = new System.Drawing.Point(17, 30);
            this.chkDest.Name = "chkDest";
            this.chkDest.Size = new System.Drawing.Size(84, 20);
            this.chkDest.TabIndex = 10;
            this.chkDest.Text = "Destacar";
            this.chkDest.UseVisualStyleBackColor = true;
            this.chkDest.CheckedChanged += new System.EventHandler(this.ChkDest_CheckedChanged);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.chkAutoUpd);
            this.groupBox1.Controls.Add(this.chkDest);
            this.groupBox1.Location = new System.Drawing.Point(103, 19);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(282, 70);
            this.groupBox1.TabIndex = 11;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Ações Automáticas";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.lblDistVert);
            this.groupBox2.Controls.Add(this.updwnDistVert);
            this.groupBox2.Controls.Add(this.btnCriar);
            this.groupBox2.Controls.Add(this.button2);
            this.groupBox2.Location = new System.Drawing.Point(12, 401);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(373, 135);
            this.groupBox2.TabIndex = 12;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Redesenhar";
            // 
            // lblDistVert
            // 
            this.lblDistVert.AutoSize = true;
            this.lblDistVert.Location = new System.Drawing.Point(16, 96);
            this.lblDistVert.Name = "lblDistVert";
            this.lblDistVert.Size = new System.Drawing.Size(199, 16);
            this.lblDistVert.TabIndex = 6;
            this.lblDistVert.Text = "Distância Máxima Entre Vértices";
            // 
            // updwnDistVert
            // 
            this.updwnDistVert.DecimalPlaces = 1;
            this.updwnDistVert.Font = new System.Drawing.Font("Microsoft Sans Serif", 13.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.updwnDistVert.Increment = new decimal(new int[] {
            5,
            0,
            0,
            65536});
            this.updwnDistVert.Location = new System.Drawing.Point(265, 84);
            this.updwnDistVert.Minimum = new decimal(new int[] {
            5,
            0,
            0,
            65536});
            this.updwnDistVert.Name = "updwnDistVert";
            this.updwnDistVert.Size = new System.Drawing.Size(94, 34);
            this.updwnDistVert.TabIndex = 5;
            this.updwnDistVert.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.updwnDistVert.Value = new decimal(new int[] {
            5,
            0,
            0,
            0});
            this.updwnDistVert.ValueChanged += new System.EventHandler(this.updwnDistVert_ValueChanged);
            // 
            // barraPS
            // 
            this.barraPS.Location = new System.Drawing.Point(12, 99);
            this.barraPS.Name = "barraPS";
            this.barraPS.Size = new System.Drawing.Size(350, 10);
            this.barraPS.TabIndex = 13;
            // 
            // barraTO
            // 
            this.barraTO.Location = new System.Drawing.Point(13, 292);
            this.barraTO.Name = "barraTO";
            this.barraTO.Size = new System.Drawing.Size(372, 10);
            this.barraTO.TabIndex = 14;
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.button3);
            this.groupBox3.Controls.Add(this.txtEsp);
            this.groupBox3.Controls.Add(this.btnAlterar);
            this.groupBox3.Location = new System.Drawing.Point(12, 307);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(373, 84);
            this.groupBox3.TabIndex = 15;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Alterar Espaçamentos";
            // 
            // button3
            // 
            this.button3.Location = new System.Drawing.Point(273, 31);
            this.button3.Name = "button3";
            this.button3.Size = new System.Drawing.Size(94, 34);
            this.button3.TabIndex = 16;
            this.button3.Text = "de Todas";
            this.button3.UseVisualStyleBackColor = true;
            this.button3.Click += new System.EventHandler(this.Button3_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.InitialImage = ((System.Drawing.Image)(resources.GetObject("pictureBox1.InitialImage")));
            this.pictureBox1.Location = new System.Drawing.Point(13, 19);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(71, 70);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox1.TabIndex = 16;
            this.pictureBox1.TabStop = false;
            // 
            // OFP
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(397, 619);
            this.ControlBox = false;
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.groupBox3);
            this.Controls.Add(this.chkZoom);
            this.Controls.Add(this.barraTO);
            this.Controls.Add(this.barraPS);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.dgRegioes);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "OFP";
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "Curvas Paramétricas";
            this.Load += new System.EventHandler(this.OFP_Load);
            ((System.ComponentModel.ISupportInitialize)(this.dgRegioes)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.updwnDistVert)).EndInit();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
