/*
 * Loads a delimited or fixed-width text file of points, previews it in a grid, lets the user
 * choose the latitude, longitude and elevation columns, and writes the points to a PointZ
 * shapefile named CSV in Program._dirDados. Reading and export both run on the BackgroundWorker.
 * The file button and the delimiter radio buttons start it with "FormataDados", which splits each
 * line, fills the preview, stores accepted row cells flat in atributosTXT and marks each column
 * numeric or text in LTipos. The import button starts it with "GeraSHP", which depends on what
 * FormataDados left behind: qtAtts cells per row, header names in colunas, and
 * poslat/poslong/poselev as column indexes. After the save it writes a two-line companion text
 * file and calls Application.Exit.
 */
using AGK_Translation_Loader;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Resources;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace ALNENEX
{
    public partial class ALNENEX : Form
    {
        /// <summary>
        /// Number of data rows rejected in the last FormataDados run because none of their cells
        /// was usable as a number.
        /// </summary>
        private int qtErros = 0;
        /// <summary>
        /// Point count, set in btnImporta_Click as atributosTXT.Count / qtAtts just before GeraSHP
        /// runs.
        /// </summary>
        private int qtPtos = 0;
        /// <summary>
        /// Cells per row: the header's cell count in delimited mode, or the number of widths in
        /// fixed-width mode.
        /// </summary>
        private int qtAtts = 0;
        /// <summary>
        /// Raw lines of the chosen file, filled by btnLerTXT_Click and re-split by every reload.
        /// </summary>
        private string[] linhas = null;
        /// <summary>
        /// Header cells of the first non-blank line; AtachaAtributosDinamico later overwrites them
        /// in place with shapefile field names.
        /// </summary>
        private string[] colunas = null;
        /// <summary>
        /// Current separator; txtLargura_TextChanged also stores the width list here, but
        /// fixed-width splitting reads txtLargura directly.
        /// </summary>
        private string delimitador = "";
        private string file = "";
        private string dec_sep = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        /// <summary>
        /// Row-major store of accepted rows: column c of row r is at c + r * qtAtts, so with 3
        /// columns row 2, column 1 is index 7.
        /// </summary>
        private List<string> atributosTXT = new List<string>();
        /// <summary>
        /// One flag per column, true while every accepted row parsed that cell as int or double; it
        /// picks double or string for the shapefile field.
        /// </summary>
        private List<Boolean> LTipos = new List<bool>();
        /// <summary>
        /// Per-row scratch list of column indexes that failed numeric parsing; these are applied to
        /// LTipos only if the row is accepted.
        /// </summary>
        private List<int> LTiposTemp = new List<int>();
        /// <summary>
        /// Positions of rejected rows, counted over non-blank lines with the header as 1.
        /// </summary>
        private List<int> LErros = new List<int>();
        /// <summary>
        /// Codes parallel to the items of listCoords, so entry k of the list has code
        /// LCoordsCoodigos[k].
        /// </summary>
        private List<string> LCoordsCoodigos = new List<string>();
        /// <summary>
        /// Selected index in listCoords; it stays -1 while the list is empty, and GeraSHP then
        /// falls back to WGS 1984.
        /// </summary>
        private int CSCodigo = -1;
        /// <summary>
        /// Column indexes chosen for latitude, longitude and elevation; -1 means none is chosen.
        /// </summary>
        private int poslat = -1;
        private int poslong = -1;
        private int poselev = -1;

        public String TXT(String ID)
        {
            // Looks the ID up in the Idioma resources under Program.myCultureInfo.
            return Idioma.ResourceManager.GetString(ID, Program.myCultureInfo);
        }
        public ALNENEX()
        {
            // Controls must exist before their captions are replaced by the localised texts below.
            InitializeComponent();
            this.Text = I18n.TXT("@ALNENEX_APPNAME");
            lbVersao.Text = I18n.TXT("@VERSAO") + ": " + this.ProductVersion;
            cbAtt.Text = I18n.TXT("@ALNENEX_cbAtt");
            gpbFile.Text = I18n.TXT("@ALNENEX_gpbFile");
            gpbOpcoes.Text = I18n.TXT("@ALNENEX_gpbOpcoes");
            gpbTipo.Text = I18n.TXT("@ALNENEX_gpbTipo");
            lbCoords.Text = I18n.TXT("@ALNENEX_lbCoords");
            lbExemplo.Text = I18n.TXT("@ALNENEX_lbExemplo");
            rbDelimitado.Text = I18n.TXT("@ALNENEX_rbDelimitado");
            rbEspaco.Text = I18n.TXT("@ALNENEX_rbEspaco");
            rbLargura.Text = I18n.TXT("@ALNENEX_rbLargura");
            rbOutros.Text = I18n.TXT("@ALNENEX_rbOutros");
            rbPontoVirgula.Text = I18n.TXT("@ALNENEX_rbPontoVirgula");
            rbTabulacao.Text = I18n.TXT("@ALNENEX_rbTabulacao");
            rbVirgula.Text = I18n.TXT("@ALNENEX_rbVirgula");
            btnAtualizar.Text = I18n.TXT("@ALNENEX_btnAtualizar");
            btnCancel.Text = I18n.TXT("@ALNENEX_btnCancel");
            btnImporta.Text = I18n.TXT("@ALNENEX_btnImporta");
            btnLerTXT.Text = I18n.TXT("@ALNENEX_btnLerTXT");
            btnStop.Text = I18n.TXT("@ALNENEX_btnStop");
            // LeSistemaCoordenadas reports its own read errors; this catch only keeps the form
            // constructible if anything else in it throws.
            try
            {
                LeSistemaCoordenadas();
            }
            catch (Exception) { }
        }

        private void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            // DoWork runs off the UI thread, so the button is changed through Invoke.
            this.btnStop.Invoke(new Action(() => { this.btnStop.Enabled = true; }));
            BackgroundWorker worker = sender as BackgroundWorker;
            if (worker.CancellationPending == true)
            {
                e.Cancel = true;
                return;
            }
            // The argument string picks the routine to run; an unknown value ends the work with no
            // effect.
            string method = e.Argument.ToString();
            switch (method)
            {
                case "FormataDados":
                    FormataDados(worker, e);
                    break;

                case "GeraSHP":
                    GeraSHP(worker, e);
                    break;

                default:
                    return;
            }
        }

        private void bgw_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
        }

        private void bgw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // RunWorkerCompleted runs on the UI thread, so controls are touched directly here; an
            // exception thrown by FormataDados or GeraSHP arrives as e.Error.
            this.btnStop.Enabled = false;
            if (e.Error != null)
            {
                MessageBox.Show(e.Error.Message, I18n.TXT("@ALNENEX_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        private void btnStop_Click(object sender, EventArgs e)
        {
            CancelaBackgroundSafe();
            this.btnStop.Enabled = false;
        }

        /// <summary>
        /// Requests cancellation and then pumps messages until the worker stops. This must happen
        /// before each RunWorkerAsync, which throws if the worker is still busy. The message
        /// pumping also matters because the worker blocks on Control.Invoke calls, which can only
        /// complete while the UI thread processes messages.
        /// </summary>
        private void CancelaBackgroundSafe()
        {
            if (bgw.IsBusy)
            {
                bgw.CancelAsync();
            }
            while (bgw.IsBusy)
            {
                // Keep UI messages moving, so the form remains
                // responsive during the asynchronous operation.
                Application.DoEvents();
            }
            bgw.Dispose();
        }

        /// <summary>
        /// Fills listCoords and LCoordsCoodigos from a configuration file whose name includes
        /// I18n.language. Only lines containing "(list " are used.
        /// </summary>
        private void LeSistemaCoordenadas()
        {
            String filepath = "C:\\Teltano\\AgroCAD\\Config\\COORDS-" + I18n.language + ".AGROCAD";
            try
            {
                string[] lines = System.IO.File.ReadAllLines(filepath, Encoding.Default);
                foreach (string line in lines)
                {
                    if (line.Trim().Contains("(list "))
                    {
                        String linha = line.Trim();
                        // On a trimmed line such as (list "Name" "Code"), index 7 is the first
                        // character after the opening quote. The name runs to the next quote, and
                        // ini + posini + 3 skips the quote, the space and the next quote to reach
                        // the code.
                        int ini = 7;
                        int posini = (linha.Substring(ini)).IndexOf("\"");
                        string sc = linha.Substring(ini, posini);
                        ini = ini + posini + 3;
                        posini = (linha.Substring(ini)).IndexOf("\"");
                        string cod = linha.Substring(ini, posini);
                        // The selection is reset to entry 0 after each line, so once loading ends
                        // the first entry is selected and the selection handler has set CSCodigo
                        // to 0.
                        CSCodigo = 0;
                        listCoords.Items.Add(sc);
                        LCoordsCoodigos.Add(cod);
                        listCoords.SelectedIndex = CSCodigo;
                    }
                }
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(I18n.TXT("@ALNENEX_Erro_1") + ":\n\n" + ex.Message, I18n.TXT("@ALNENEX_APPNAME"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Returns false for null or empty text. It also returns false when the text has no U+FFFD
        /// but re-reading its ANSI bytes as UTF-8 produces one. Every other case returns true.
        /// </summary>
        internal static bool DetectInvalidChars(string s)
        {
            if (string.IsNullOrEmpty(s)) { return false; }
            string utf8 = ToUTF8(s);
            if (s.Any(ch => ch == '\uFFFD'))
            {
            }
            else
            {
                if (utf8.Any(ch => ch == '\uFFFD'))
                    return false;
                else
                    return true;
            }
            return true;
        }

        /// <summary>
        /// Encodes with the system ANSI code page and decodes the bytes as UTF-8. UTF-8 text that
        /// was wrongly read as ANSI comes back correct, while genuine ANSI accented bytes become
        /// U+FFFD.
        /// </summary>
        public static string ToUTF8(string texto)
        {
            if (string.IsNullOrEmpty(texto)) { return ""; }
            return Encoding.UTF8.GetString(Encoding.Default.GetBytes(texto));
        }

        /// <summary>
        /// Reads the file as ANSI and tests whether its bytes are valid UTF-8. In a Western code
        /// page, the bytes C3 A9 read back as "é" with no U+FFFD, so UTF-8 is chosen. A lone E9
        /// byte yields U+FFFD, so ANSI is kept. Pure ASCII files and files whose ANSI read already
        /// holds U+FFFD get UTF-8; empty files get ANSI.
        /// </summary>
        internal static Encoding DetectEncoding(string file)
        {
            string s = File.ReadAllText(file, Encoding.Default); // Load as ANSI
            if (string.IsNullOrEmpty(s)) { return Encoding.Default; }
            string utf8 = ToUTF8(s);
            if (s.Any(ch => ch == '\uFFFD'))
            {
            }
            else
            {
                if (utf8.Any(ch => ch == '\uFFFD'))
                    return Encoding.Default;
                else
                    return Encoding.UTF8;
            }
            return Encoding.UTF8;
        }
        private void btnLerTXT_Click(object sender, EventArgs e)
        {
            EscolheCSV();
            try
            {
                Encoding encode;
                // With a blank path the read throws; the message is suppressed and file reverts to
                // the path shown in txtFile, so the previously loaded lines stay current.
                encode = DetectEncoding(file);
                linhas = System.IO.File.ReadAllLines(file, encode);
            }
            catch (Exception ex)
            {
                if (!String.IsNullOrWhiteSpace(file))
                {
                    MessageBox.Show(ex.Message, I18n.TXT("@ALNENEX_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                file = txtFile.Text;
                return;
            }
            if (!String.IsNullOrWhiteSpace(file))
            {
                // The worker is stopped first because RunWorkerAsync throws while it is busy.
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("FormataDados");
            }
        }//btnLerTXT_Click

        private void EscolheCSV()
        {
            dgOpen.DefaultExt = "csv";
            dgOpen.Filter = I18n.TXT("@ALNENEX_Browse_filter");
            dgOpen.ShowDialog();
            // Whatever the dialog returned is used as-is; btnLerTXT_Click handles a blank or
            // unreadable path.
            file = dgOpen.FileName;
        }//EscolheCSV

        private void FormataDados(BackgroundWorker worker, DoWorkEventArgs e)
        {
            // Placeholder only; colunas is replaced by the header cells once the first non-blank
            // line is read.
            colunas = new string[qtPtos * qtAtts];
            atributosTXT.Clear();
            LTipos.Clear();
            LErros.Clear();
            qtErros = 0;
            listDados.Invoke(new Action(() => { listDados.GridLines = true; }));
            listDados.Invoke(new Action(() => { listDados.Clear(); }));
            listLat.Invoke(new Action(() => { listLat.Enabled = false; }));
            listLat.Invoke(new Action(() => { listLat.Items.Clear(); }));
            listLat.Invoke(new Action(() => { listLat.Text = ""; }));
            listLong.Invoke(new Action(() => { listLong.Enabled = false; }));
            listLong.Invoke(new Action(() => { listLong.Items.Clear(); }));
            listLong.Invoke(new Action(() => { listLong.Text = ""; }));
            listElev.Invoke(new Action(() => { listElev.Enabled = false; }));
            listElev.Invoke(new Action(() => { listElev.Items.Clear(); }));
            listElev.Invoke(new Action(() => { listElev.Text = ""; }));
            txtFile.Invoke(new Action(() => { txtFile.Text = file; }));
            int i = 0;
            progressBar.Invoke(new Action(() => { progressBar.Minimum = 0; }));
            progressBar.Invoke(new Action(() => { progressBar.Maximum = linhas.Count(); }));
            progressBar.Invoke(new Action(() => { progressBar.Value = 0; }));
            listDados.Invoke(new Action(() => { listDados.BeginUpdate(); }));
            foreach (string line in linhas)
            {
                if (worker.CancellationPending == true)
                {
                    e.Cancel = true;
                    break;
                }
                //linha em branco - pular
                if (String.IsNullOrEmpty(line.Trim())) { continue; }
                var l = line;
                string[] celulas;
                LTiposTemp.Clear();
                // A trailing separator is dropped, so "a;b;" gives two cells rather than an extra
                // empty third one.
                if (l.Substring(l.Length - 1, 1) == delimitador)
                {
                    l = l.Substring(0, l.Length - 1);
                }
                if (rbDelimitado.Checked)
                {
                    celulas = l.Split(new string[] { delimitador }, StringSplitOptions.None);
                    if (i == 0)
                    {
                        qtAtts = celulas.Count();
                        colunas = celulas;
                        for (int j = 0; j < qtAtts; j++)
                        {
                            LTipos.Add(true);
                            // Invoke blocks until the UI thread has run the lambda, so the
                            // captured loop variable j still holds the current index.
                            listDados.Invoke(new Action(() => { listDados.Columns.Add(celulas[j], 75); }));
                            listLat.Invoke(new Action(() => { listLat.Items.Add(celulas[j]); }));
                            listLong.Invoke(new Action(() => { listLong.Items.Add(celulas[j]); }));
                            listElev.Invoke(new Action(() => { listElev.Items.Add(celulas[j]); }));
                        }
                    }
                    else
                    {
                        // Short rows are padded with "" up to the header length. Longer rows keep
                        // their extra cells in the preview, but only the first qtAtts are stored.
                        if (celulas.Length < colunas.Length)
                        {
                            int ini = celulas.Length;
                            Array.Resize(ref celulas, colunas.Length);
                            for (int k = ini; k < celulas.Length; k++) { celulas[k] = ""; }
                        }
                        int qt = 0;
                        for (int j = 0; j < qtAtts; j++)
                        {
                            int valor;//verifica se coluna é integer
                            if (!Int32.TryParse(celulas[j], out valor))
                            {
                                double valorD;//verifica se coluna é para float
                                if (!double.TryParse(celulas[j], out valorD))
                                {
                                    LTiposTemp.Add(j);
                                    // Text containing d or °, plus ' and ", is treated as
                                    // degrees-minutes-seconds. It still marks the column as text,
                                    // but it is not counted against the row, so a row of DMS
                                    // coordinates is accepted.
                                    if (!((celulas[j].Contains("d") | celulas[j].Contains("°")) && celulas[j].Contains("'") && celulas[j].Contains("\"")))
                                    {
                                        qt++;
                                    }
                                }
                            }
                            // qt can only reach qtAtts at the last column, so a row is rejected
                            // only when all of its cells failed. A rejected row does not change
                            // LTipos and adds nothing to atributosTXT.
                            if (qt == qtAtts)
                            {
                                qtErros++;
                                LErros.Add(i + 1);
                            }
                            else
                            {
                                // Accepted rows are committed once, at the last column: failed
                                // columns become text in LTipos, and the row's cells are appended.
                                // For the header "Nome;Lat;Long" and the row "P1;-23;-46", only
                                // column 0 fails, so the row is kept and Nome becomes a text
                                // column.
                                if (j == qtAtts - 1)
                                {
                                    foreach (int pos in LTiposTemp)
                                    {
                                        LTipos[pos] = false;
                                    }
                                    foreach (string atributo in celulas.Take(qtAtts))
                                    {
                                        atributosTXT.Add(atributo);
                                    }
                                }
                            }
                        }
                        // Rejected rows are still shown in the preview, at position i - 1 under
                        // the header-less numbering.
                        ListViewItem lista = new ListViewItem(celulas);
                        listDados.Invoke(new Action(() => { listDados.Items.Insert(i - 1, lista); }));
                    }
                }
                else
                {
                    // Widths come from txtLargura as comma-separated integers, and cells are cut
                    // one after another. With "10,8,5" and a 20-character line, the cells are
                    // [0,10), [10,18) and the 2 characters left; a cell that starts past the end
                    // is "".
                    String[] width = txtLargura.Text.Split(new string[] { "," }, StringSplitOptions.None); ;
                    qtAtts = width.Count();
                    celulas = new string[qtAtts];
                    int ini = 0;
                    int qt = 0;
                    for (int j = 0; j < qtAtts; j++)
                    {
                        string sTemp;
                        int tam = Convert.ToInt16(width[j]);
                        if (ini + tam <= l.Length)
                        {
                            sTemp = l.Substring(ini, tam);
                        }
                        else { sTemp = ini < l.Length ? l.Substring(ini) : ""; }
                        celulas[j] = sTemp;
                        ini = ini + tam;
                        if (i == 0)
                        {
                            LTipos.Add(true);
                            // colunas is only assigned after the last width, when the header array
                            // holds every cell.
                            if (j == qtAtts - 1) { colunas = celulas; }
                            listDados.Invoke(new Action(() => { listDados.Columns.Add(sTemp, 75); }));
                            listLat.Invoke(new Action(() => { listLat.Items.Add(sTemp); }));
                            listLong.Invoke(new Action(() => { listLong.Items.Add(sTemp); }));
                            listElev.Invoke(new Action(() => { listElev.Items.Add(sTemp); }));
                        }
                        else
                        {
                            int valor;//verifica se coluna é integer
                            if (!Int32.TryParse(celulas[j], out valor))
                            {
                                double valorD;//verifica se coluna é para float
                                if (!double.TryParse(celulas[j], out valorD))
                                {
                                    LTiposTemp.Add(j);
                                    // Fixed-width rows have no DMS exception: every non-numeric
                                    // cell counts toward rejecting the row.
                                    qt++;
                                }
                            }
                            if (qt == qtAtts)
                            {
                                qtErros++;
                                LErros.Add(i + 1);
                            }
                            else
                            {
                                if (j == qtAtts - 1)
                                {
                                    foreach (int pos in LTiposTemp)
                                    {
                                        LTipos[pos] = false;
                                    }
                                    foreach (string atributo in celulas)
                                    {
                                        atributosTXT.Add(atributo);
                                    }
                                }
                            }
                            // The preview row is inserted once per line, after its last cell has
                            // been cut.
                            if (j == qtAtts - 1)
                            {
                                ListViewItem lista = new ListViewItem(celulas);
                                listDados.Invoke(new Action(() => { listDados.Items.Insert(i - 1, lista); }));
                            }
                        }
                    }
                }
                i++;
                progressBar.Invoke(new Action(() => { progressBar.Increment(1); }));
            }
            listDados.Invoke(new Action(() => { listDados.EndUpdate(); }));
            // Text drawn with CreateGraphics is not kept, so the next repaint of the bar erases
            // it.
            progressBar.Invoke(new Action(() =>
            {
                if (!worker.CancellationPending)
                {
                    progressBar.CreateGraphics().DrawString(I18n.TXT("@ALNENEX_progressBar_1"), new System.Drawing.Font("Arial", 10.25f, FontStyle.Bold),
                        Brushes.Red, new PointF((progressBar.Width / 2) - 66, (progressBar.Height / 2) - 9));
                }
                else
                {
                    progressBar.CreateGraphics().DrawString(I18n.TXT("@ALNENEX_progressBar_2"), new System.Drawing.Font("Arial", 10.25f, FontStyle.Bold),
                        Brushes.Red, new PointF((progressBar.Width / 2) - 46, (progressBar.Height / 2) - 9));
                }
            }));
            // i - 1 is the number of data rows. The list is shown only when some but not all rows
            // failed: with 10 data rows (i = 11), 3 errors are listed, but 10 errors show nothing.
            if (qtErros > 0 && qtErros < (i - 1))
            {
                string sErros = "";
                for (int j = 0; j < LErros.Count; j++)
                {
                    sErros = (sErros + LErros[j]);
                    if (j < LErros.Count - 1) { sErros = sErros + ","; }
                }
                MessageBox.Show(I18n.TXT("@ALNENEX_Erro_2") + " " + qtErros + " " + I18n.TXT("@ALNENEX_Erro_3") + ":\n" + sErros, I18n.TXT("@ALNENEX_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            {
                // Preselects the first header containing LAT, LONG or ELEV, ignoring case, with
                // ALTI as an elevation fallback. FindString returns the index of the first item
                // starting with that text, or -1.
                var posLat = Array.Find(colunas, x => x.ToUpper().Contains("LAT"));
                if (posLat != null)
                {
                    poslat = listLat.FindString(posLat);
                }
                var posLong = Array.Find(colunas, x => x.ToUpper().Contains("LONG"));
                if (posLong != null)
                {
                    poslong = listLat.FindString(posLong);
                }
                var posElev = Array.Find(colunas, x => x.ToUpper().Contains("ELEV"));
                if (posElev != null)
                {
                    poselev = listElev.FindString(posElev);
                }
                if (poselev == -1)
                {
                    var posAlti = Array.Find(colunas, x => x.ToUpper().Contains("ALTI"));
                    if (posAlti != null)
                    {
                        poselev = listLat.FindString(posAlti);
                    }
                }
                listLat.Invoke(new Action(() => { listLat.Enabled = true; }));
                // Setting SelectedIndex fires the selection handlers, which copy the index back
                // and enable import once latitude and longitude are both set.
                listLat.Invoke(new Action(() => { listLat.SelectedIndex = poslat; }));
                listLong.Invoke(new Action(() => { listLong.Enabled = true; }));
                listLong.Invoke(new Action(() => { listLong.SelectedIndex = poslong; }));
                listElev.Invoke(new Action(() => { listElev.Enabled = true; }));
                listElev.Invoke(new Action(() => { listElev.SelectedIndex = poselev; }));
            }
        }

        /// <summary>
        /// Converts degrees-minutes-seconds text to decimal degrees. It returns 0 unless the text
        /// contains d or °, plus ' and ". Surrounding quotes are trimmed, ° becomes d, and if there
        /// are no spaces, spaces are inserted after d and '. So 45d30'15" becomes "45d 30' 15" and
        /// gives 45 + 30/60 + 15/3600 = 45.5041667.
        /// </summary>
        public static double DMS2Decimal(string dmsCoord)
        {
            double dResultado = 0;
            if (!((dmsCoord.Contains("d") | dmsCoord.Contains("°")) && dmsCoord.Contains("'") && dmsCoord.Contains("\"")))
            {
                return dResultado;
            }
            dmsCoord = dmsCoord.Trim('\"');
            dmsCoord = dmsCoord.Replace("°", "d");
            if (!dmsCoord.Contains(' '))
            {
                int posdec = dmsCoord.IndexOf('"');
                if (posdec >= 0) dmsCoord = dmsCoord.Substring(0, posdec + 2) + " " + dmsCoord.Substring(posdec + 2);
                int posdec1 = dmsCoord.IndexOf('\'');
                dmsCoord = dmsCoord.Substring(0, posdec1 + 1) + " " + dmsCoord.Substring(posdec1 + 1);
                int posdec2 = dmsCoord.IndexOf('d');
                dmsCoord = dmsCoord.Substring(0, posdec2 + 1) + " " + dmsCoord.Substring(posdec2 + 1);
            }
            string[] coordsArray = dmsCoord.Split(' ');
            // Anything other than degrees, minutes and seconds, optionally followed by a
            // hemisphere letter, gives 0 rather than an exception.
            if (coordsArray.Length != 3 && coordsArray.Length != 4) return dResultado;
            double d = Convert.ToDouble(coordsArray[0].Trim('d'), CultureInfo.InvariantCulture);//para en formatar em ponto (.) 
            double m = Convert.ToDouble(coordsArray[1].Trim('\''), CultureInfo.InvariantCulture);
            double s = Convert.ToDouble(coordsArray[2].Trim('"'), CultureInfo.InvariantCulture);
            // A negative degree subtracts the fractional part, so "-45d 30' 15" gives -45.5041667
            // instead of -44.4958333.
            if (!coordsArray[0].StartsWith("-")) dResultado = d + (m / 60 + s / 3600);
            else dResultado = d - (m / 60 + s / 3600);
            if (coordsArray.Length == 4)
            {
                var GNS = coordsArray[3].ToUpper();
                // A trailing S or W flips the sign: "45d 30' 15" S" gives -45.5041667.
                if (GNS == "S" || GNS == "W")
                {
                    dResultado = dResultado * -1;
                }
            }
            return dResultado;
        }

        /// <summary>
        /// Builds one point per stored row, drops the attribute rows whose point failed, and saves
        /// CSV.shp plus the companion CSV.txt.
        /// </summary>
        private void GeraSHP(BackgroundWorker worker, DoWorkEventArgs e)
        {
            // Earlier output files named CSV.* are removed first; a file that cannot be deleted is
            // skipped.
            foreach (string toBeDeleted in Directory.GetFiles(Program._dirDados, "CSV.*", SearchOption.TopDirectoryOnly))
            {
                try
                {
                    File.Delete(toBeDeleted);
                }
                catch { }
            }

            progressBar.Invoke(new Action(() => { progressBar.Minimum = 0; }));
            progressBar.Invoke(new Action(() => { progressBar.Maximum = qtPtos; }));
            progressBar.Invoke(new Action(() => { progressBar.Value = 0; }));
            bool isdms = false;
            // The DMS or decimal choice is made once, from row 0's latitude cell, and applied to
            // every row.
            var valorc = atributosTXT[poslat];
            if (valorc.Contains("°") || valorc.Contains("d"))
            {
                if (valorc.Contains("'") && valorc.Contains("\""))
                {
                    isdms = true;
                }
            }
            List<Coordinate> ptos = new List<Coordinate>(qtPtos);
            List<int> falhas = new List<int>();
            for (int j = 0; j < qtPtos; j++)
            {
                if (worker.CancellationPending == true)
                {
                    e.Cancel = true;
                    break;
                }
                try
                {
                    double x;
                    double y;
                    if (!isdms)
                    {
                        // In decimal mode, "-46.63" becomes "-46,63" under a comma culture before
                        // parsing; x comes from the longitude column and y from the latitude
                        // column.
                        x = Convert.ToDouble((atributosTXT[poslong + j * qtAtts]).Replace(".", dec_sep));
                        y = Convert.ToDouble((atributosTXT[poslat + j * qtAtts]).Replace(".", dec_sep));
                    }
                    else
                    {
                        // DMS text that cannot be converted becomes 0 instead of throwing, so such
                        // rows are kept at 0.
                        x = DMS2Decimal(atributosTXT[poslong + j * qtAtts]);
                        y = DMS2Decimal(atributosTXT[poslat + j * qtAtts]);
                    }
                    double z;
                    if (poselev >= 0)
                    {
                        // Without an elevation column, every point gets z = 0.
                        z = Convert.ToDouble((atributosTXT[poselev + j * qtAtts]).Replace(".", dec_sep));
                    }
                    else { z = 0; }
                    Coordinate coord = new Coordinate();
                    coord = new Coordinate(x, y, z);
                    ptos.Add(coord);
                }
                catch (Exception) { falhas.Add(j); }
                progressBar.Invoke(new Action(() => { progressBar.Increment(1); }));
            }
            // Rows whose point could not be built are taken out, so feature i keeps the
            // attributes of its own row.
            for (int k = falhas.Count - 1; k >= 0; k--)
            {
                // Going from the last failure backwards keeps earlier offsets valid. With qtAtts 3
                // and failures {1, 4}, row 4 (indexes 12–14) is removed before row 1 (indexes
                // 3–5); the other order would shift row 4 to indexes 9–11.
                atributosTXT.RemoveRange(falhas[k] * qtAtts, qtAtts);
            }

            //Salvando em Shapefile
            Feature ft = new Feature();
            ft.ShapeType = ShapeType.PointZ;
            FeatureSet fts = new FeatureSet(FeatureType.Point);
            // The feature set holds points with Z values, matching the three-value coordinates
            // built above.
            fts.CoordinateType = CoordinateType.Z;
            // WGS 1984 is assigned only when no entry of the coordinate-system list is selected;
            // otherwise the chosen code goes to the companion file instead.
            if (CSCodigo == -1)
            {
                AplicaSistemaCoordenadas(fts);
            }
            fts.Features.Add(ptos);
            // Attribute fields are added only while the "import attributes" box is ticked.
            if (cbAtt.Checked)
            {
                AtachaAtributosDinamico(fts);
            }
            string shpPath = System.IO.Path.Combine(Program._dirDados, "CSV.shp");
            string fileInfo = System.IO.Path.Combine(Program._dirDados, "CSV.txt");
            // The save overwrites existing files; if it fails, the message is shown but the
            // companion file is still written and the application still exits.
            try { fts.SaveAs(shpPath, true); }
            catch (Exception ex)
            {
                MessageBox.Show(I18n.TXT("@ALNENEX_Erro_4") + ":\n" + shpPath + "\n\n"
                    + ex.Message, I18n.TXT("@ALNENEX_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
            try
            {
                // Write the string to a file.
                using (StreamWriter file = new StreamWriter(fileInfo, false, Encoding.Default))
                {
                    string s;
                    if (CSCodigo >= 0) { s = LCoordsCoodigos[CSCodigo]; }
                    else { s = ""; }
                    file.WriteLine(s);
                    if (cbAtt.Checked)
                    {
                        file.WriteLine("1");
                    }
                    else
                    {
                        file.WriteLine("0");
                    }
                }
                Application.Exit();
            }
            catch (Exception) { Application.Exit(); }//só para fechar a janela aberta. O resto do codigo não tem importância
        }

        /// <summary>
        /// Tags the feature set as WGS 1984 geographic coordinates.
        /// </summary>
        private void AplicaSistemaCoordenadas(FeatureSet fs)
        {
            ProjectionInfo esriWGS = null;
            esriWGS = KnownCoordinateSystems.Geographic.World.WGS1984;
            fs.Projection = esriWGS;
        }//AplicaSistemaCoordenadas

        /// <summary>
        /// Adds one DataTable field per header and fills it for each feature from atributosTXT. It
        /// assumes features and stored rows are in the same order after GeraSHP removed the failed
        /// rows.
        /// </summary>
        private void AtachaAtributosDinamico(FeatureSet fts)
        {
            progressBar.Invoke(new Action(() => { progressBar.Minimum = 0; }));
            progressBar.Invoke(new Action(() => { progressBar.Maximum = qtPtos; }));
            progressBar.Invoke(new Action(() => { progressBar.Value = 0; }));

            for (int j = 0; j < colunas.Length; j++)
            {
                // Only ASCII letters and digits are kept, and names are cut to 9 characters. A
                // header whose name ends up empty gets no field; it keeps its original text, so
                // the fill loop below fails on it and skips it.
                string NOMECOLUNA = Regex.Replace(colunas[j], "[^A-Za-z0-9]", "");
                if (NOMECOLUNA.Replace(" ", "").Length > 0)
                {
                    if (NOMECOLUNA.Length > 9)
                    {
                        NOMECOLUNA = NOMECOLUNA.Substring(0, 9);
                    }
                    // Headers that contain the shortened name more than once get the column index
                    // appended. "Profundidade A" and "Profundidade B" in columns 2 and 3 become
                    // Profundid2 and Profundid3.
                    if (Array.FindAll(colunas, x => x.Contains(NOMECOLUNA)).Length > 1)
                    {
                        NOMECOLUNA = NOMECOLUNA + j;
                    }
                    // colunas is rewritten in place so the fill loop can index DataRow by field
                    // name.
                    colunas[j] = NOMECOLUNA;

                    try
                    {
                        // Columns that parsed as numbers in every accepted row become double
                        // fields; any other column becomes a string field. A duplicate name makes
                        // Add throw, and the message is shown with that field skipped.
                        if (LTipos[j])
                        {
                            fts.DataTable.Columns.Add(new DataColumn(NOMECOLUNA, typeof(double)));
                        }
                        else
                        {
                            fts.DataTable.Columns.Add(new DataColumn(NOMECOLUNA, typeof(string)));
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(I18n.TXT("@ALNENEX_Erro_5") + ".\n\n" + ex.Message, I18n.TXT("@ALNENEX_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                }
            }

            //Preenche linha a linha
            for (int i = 0; i < fts.Features.Count; i++)
            {
                fts.Features[i].DataRow.BeginEdit();
                for (int j = 0; j < colunas.Length; j++)
                {
                    try
                    {
                        object o = null;
                        if (!LTipos[j])
                        {
                            // Feature i takes column j from index j + i * qtAtts; numeric columns
                            // are converted with the same "." to culture separator rule as the
                            // coordinates.
                            o = atributosTXT[j + i * qtAtts];
                        }
                        else
                        {
                            o = Convert.ToDouble((atributosTXT[j + i * qtAtts]).Replace(".", dec_sep));
                        }
                        fts.Features[i].DataRow[colunas[j]] = o;
                    }
                    catch (Exception)
                    { }
                }
                fts.Features[i].DataRow.EndEdit();
                progressBar.Invoke(new Action(() => { progressBar.Increment(1); }));
            }
        }//AtachaAtributos

        private void AjustaOpcoesDelimitacao()
        {
            // In delimited mode, the radio button matching delimitador is checked, and any other
            // separator selects "Outros" with txtOutros' text. Checking a radio button runs its
            // CheckedChanged handler, which can start a reload. Fixed-width mode enables only the
            // widths box and the refresh button.
            ttAtualizar.SetToolTip(btnAtualizar, I18n.TXT("@ALNENEX_ttAtualizar"));
            if (rbDelimitado.Checked)
            {
                txtLargura.Enabled = false;
                btnAtualizar.Enabled = false;
                rbPontoVirgula.Enabled = true;
                rbVirgula.Enabled = true;
                rbTabulacao.Enabled = true;
                rbEspaco.Enabled = true;
                rbOutros.Enabled = true;
                txtOutros.Enabled = false;
                switch (delimitador)
                {
                    case ";":
                        rbPontoVirgula.Checked = true;
                        delimitador = ";";
                        break;

                    case ",":
                        rbVirgula.Checked = true;
                        delimitador = ",";
                        break;

                    case "\t":
                        rbTabulacao.Checked = true;
                        delimitador = "\t";
                        break;

                    case " ":
                        rbEspaco.Checked = true;
                        delimitador = " ";
                        break;

                    default:
                        btnAtualizar.Enabled = true;
                        rbOutros.Checked = true;
                        txtOutros.Enabled = true;
                        delimitador = txtOutros.Text;
                        break;
                }
            }
            else
            {
                txtLargura.Enabled = true;
                btnAtualizar.Enabled = true;
                rbPontoVirgula.Enabled = false;
                rbVirgula.Enabled = false;
                rbTabulacao.Enabled = false;
                rbEspaco.Enabled = false;
                rbOutros.Enabled = false;
                txtOutros.Enabled = false;
            }
        }//AjustaOpcoesDelimitacao

        private void btnImporta_Click(object sender, EventArgs e)
        {
            // Disabled at once so a second click cannot start another export.
            btnImporta.Enabled = false;
            // Example: 30 stored cells with 3 columns give 10 points.
            qtPtos = atributosTXT.Count / qtAtts;
            CancelaBackgroundSafe();
            bgw.RunWorkerAsync("GeraSHP");
        }

        private void cbLat_SelectedIndexChanged(object sender, EventArgs e)
        {
            {
                poslat = listLat.SelectedIndex;
            }
            // Import needs both latitude and longitude and more than one header column; elevation
            // is optional in all three handlers.
            if (poslat >= 0
                & poslong >= 0
                & colunas.Count() > 1)
            {
                btnImporta.Enabled = true;
            }
            else { btnImporta.Enabled = false; }
        }

        private void cbLong_SelectedIndexChanged(object sender, EventArgs e)
        {
            poslong = listLong.SelectedIndex;
            if (poslat >= 0
                & poslong >= 0
                & colunas.Count() > 1)
            {
                btnImporta.Enabled = true;
            }
            else { btnImporta.Enabled = false; }
        }

        private void cbElev_SelectedIndexChanged(object sender, EventArgs e)
        {
            poselev = listElev.SelectedIndex;
            if (poslat >= 0
                & poslong >= 0
                & colunas.Count() > 1)
            {
                btnImporta.Enabled = true;
            }
            else { btnImporta.Enabled = false; }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }

        private void rbDelimitado_CheckedChanged(object sender, EventArgs e)
        {
            // This handler also fires when the fixed-width option takes the check, since the two
            // form one group. It only stops the worker; it does not reload.
            btnLerTXT.Enabled = true;
            btnImporta.Enabled = false;
            AjustaOpcoesDelimitacao();
            if (!String.IsNullOrWhiteSpace(file))
            {
                CancelaBackgroundSafe();
            }
        }

        private void rbPontoVirgula_CheckedChanged(object sender, EventArgs e)
        {
            // Each separator handler also fires when its button is unchecked. Only the newly
            // checked one reloads, because of the Checked test, and all column choices are reset.
            delimitador = ";";
            btnAtualizar.Enabled = false;
            txtOutros.Enabled = false;
            btnLerTXT.Enabled = true;
            btnImporta.Enabled = false;
            poslat = -1; poslong = -1; poselev = -1;
            if (!String.IsNullOrWhiteSpace(file) & rbPontoVirgula.Checked)
            {
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("FormataDados");
            }
        }

        private void rbVirgula_CheckedChanged(object sender, EventArgs e)
        {
            // Same as the semicolon handler, with a comma.
            delimitador = ",";
            btnAtualizar.Enabled = false;
            txtOutros.Enabled = false;
            btnLerTXT.Enabled = true;
            btnImporta.Enabled = false;
            poslat = -1; poslong = -1; poselev = -1;
            if (!String.IsNullOrWhiteSpace(file) & rbVirgula.Checked)
            {
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("FormataDados");
            }
        }

        private void rbTabulacao_CheckedChanged(object sender, EventArgs e)
        {
            // Same as the semicolon handler, with a tab.
            delimitador = "\t";
            btnAtualizar.Enabled = false;
            txtOutros.Enabled = false;
            btnLerTXT.Enabled = true;
            btnImporta.Enabled = false;
            poslat = -1; poslong = -1; poselev = -1;
            if (!String.IsNullOrWhiteSpace(file) & rbTabulacao.Checked)
            {
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("FormataDados");
            }
        }

        private void rbEspaco_CheckedChanged(object sender, EventArgs e)
        {
            // Same as the semicolon handler, with a space.
            delimitador = " ";
            btnAtualizar.Enabled = false;
            txtOutros.Enabled = false;
            btnLerTXT.Enabled = true;
            btnImporta.Enabled = false;
            poslat = -1; poslong = -1; poselev = -1;
            if (!String.IsNullOrWhiteSpace(file) & rbEspaco.Checked)
            {
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("FormataDados");
            }
        }

        private void rbOutros_CheckedChanged(object sender, EventArgs e)
        {
            txtOutros.Enabled = true;
            btnAtualizar.Enabled = true;
            // The custom separator is whatever txtOutros holds at this moment; later edits take
            // effect through btnAtualizar.
            delimitador = txtOutros.Text;
            btnLerTXT.Enabled = true;
            btnImporta.Enabled = false;
            poslat = -1; poslong = -1; poselev = -1;
            if (!String.IsNullOrWhiteSpace(file) & rbOutros.Checked)
            {
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("FormataDados");
            }
        }

        private void btnAtualizar_Click(object sender, EventArgs e)
        {
            // Text edits in txtOutros and txtLargura do not reload on their own; this button
            // re-runs FormataDados with the current settings.
            if (!String.IsNullOrWhiteSpace(file))
            {
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("FormataDados");
            }
        }

        private void txtOutros_TextChanged(object sender, EventArgs e)
        {
            // Only the separator is updated; nothing is reloaded until btnAtualizar is clicked.
            delimitador = txtOutros.Text;
        }

        private void txtLargura_TextChanged(object sender, EventArgs e)
        {
            // In fixed-width mode FormataDados reads the widths from txtLargura itself; this only
            // keeps delimitador in step.
            delimitador = txtLargura.Text;
        }

        private void listCoords_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Selects which code from LCoordsCoodigos is written to the companion file and whether
            // WGS 1984 is applied.
            CSCodigo = listCoords.SelectedIndex;
        }
    }
}
