/*
 * Drives a classification form over the active AutoCAD drawing. On load it lists the visible
 * layers, restores three size limits and their check boxes from AGE keys, and builds a repeated
 * color palette. It then fills the group list, one row per palette entry, from the static
 * LGRUPOS/LIDX pair. It also keeps a client → farm → plot cascade whose only storage is the file
 * names in the cft config folder: an active entry is a CA/FA/TA file, a removed one is the same
 * name with CX/FX/TX. Removing and adding rename files between the two prefixes, then call
 * monta_CFT to rebuild everything from disk, and troca_CLI/troca_FAZ refill the dependent combos
 * from the lists it built.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using System.IO;
using System.Drawing;
using System.Runtime.CompilerServices;
using AGK_Translation_Loader;

namespace MELROVAN
{
    public partial class CLASS : Form
    {
        /// <summary>
        /// Read once when the form is constructed and again in CLASS_Load, where the copy is
        /// repeated; if the file is missing, File.ReadAllLines throws and the form cannot be
        /// created.
        /// </summary>
        public string[] PALETA_CORES = System.IO.File.ReadAllLines("c:\\teltano\\agrocad\\config\\COLORS_CFF.txt");

        /// <summary>
        /// Parallel to LIDX: LGRUPOS[k] holds the data shown on palette row LIDX[k]. Both are
        /// static, so every instance of the form shares them until CLASS_Load replaces them.
        /// </summary>
        public static List<GRUPOS_CLA> LGRUPOS;
        /// <summary>
        /// Palette row indices of the rows that have a group; monta_lv_classificacao maps a row to
        /// its group with LIDX.IndexOf.
        /// </summary>
        public static List<int> LIDX;

        /// <summary>
        /// One entry per CA file: the upper-cased name without extension, split on '#', so CA#X.txt
        /// becomes ["CA","X"] and the client name is at [1].
        /// </summary>
        public List<List<string>> _CLI = new List<List<string>>();
        /// <summary>
        /// One entry per FA file, laid out as [prefix, client, farm]; troca_CLI filters it by
        /// client.
        /// </summary>
        public List<List<string>> _FAZ = new List<List<string>>();
        /// <summary>
        /// One entry per TA file, laid out as [prefix, client, farm, plot]; troca_FAZ filters it by
        /// client and farm.
        /// </summary>
        public List<List<string>> _TAL = new List<List<string>>();
        public List<List<string>> _CFT = new List<List<string>>();

        public string TITULOLEG = "";

        /// <summary>
        /// Escape with no modifier keys sets Cancel and closes the form. The key still goes to the
        /// base class afterwards, so its default handling also runs.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            if (Control.ModifierKeys == Keys.None && keyData == Keys.Escape)
            {
                this.DialogResult = DialogResult.Cancel;
                this.Close();
            }
            return base.ProcessDialogKey(keyData);
        }
        /// <summary>
        /// InitializeComponent must run first because it creates every control whose caption is set
        /// here; each caption is looked up through I18n by key.
        /// </summary>
        public CLASS()
        {
            InitializeComponent();
            this.Text = I18n.TXT("@CLASS_CLASS");
            label1.Text = I18n.TXT("@CLASS_label1");
            label2.Text = I18n.TXT("@CLASS_label2");
            label3.Text = I18n.TXT("@CLASS_label3");
            label4.Text = I18n.TXT("@CLASS_label4");
            btnSair.Text = I18n.TXT("@CLASS_btnSair");
            button1.Text = I18n.TXT("@CLASS_button1");
            button1.Text = I18n.TXT("@CLASS_button1");
            button2.Text = I18n.TXT("@CLASS_button2");
            btnLayers.Text = I18n.TXT("@CLASS_btnLayers");
            button3.Text = I18n.TXT("@CLASS_button3");
            button4.Text = I18n.TXT("@CLASS_button4");
            label6.Text = I18n.TXT("@CLASS_label6");
            groupBox1.Text = I18n.TXT("@CLASS_groupBox1");
            groupBox2.Text = I18n.TXT("@CLASS_groupBox2");
            btnNome.Text = I18n.TXT("@CLASS_btnNome");
            btnGrupo.Text = I18n.TXT("@CLASS_btnGrupo");
            btnGleba.Text = I18n.TXT("@CLASS_btnGleba");
            btnLimpar.Text = I18n.TXT("@CLASS_btnLimpar");
            btnTipo.Text = I18n.TXT("@CLASS_btnTipo");
            btnCFT.Text = I18n.TXT("@CLASS_btnCFT");

            tabPage1.Text = I18n.TXT("@CLASS_tabPage1");

            grpCritLay.Text = I18n.TXT("@CLASS_grpCritLay");
            button11.Text = I18n.TXT("@CLASS_button11");
            button10.Text = I18n.TXT("@CLASS_button10");
            button9.Text = I18n.TXT("@CLASS_button9");
            button8.Text = I18n.TXT("@CLASS_button8");
            button7.Text = I18n.TXT("@CLASS_button7");
            button6.Text = I18n.TXT("@CLASS_button6");
            button5.Text = I18n.TXT("@CLASS_button5");

            tabPage2.Text = I18n.TXT("@CLASS_tabPage2");
            btnLegenda.Text = I18n.TXT("@CLASS_btnLegenda");
            btnReconhecer.Text = I18n.TXT("@CLASS_btnReconhecer");

            tabPage3.Text = I18n.TXT("@CLASS_tabPage3");
            grpLimSel.Text = I18n.TXT("@CLASS_grpLimSel");
            chkLimQtd.Text = I18n.TXT("@CLASS_chkLimQtd");
            chkLimTam.Text = I18n.TXT("@CLASS_chkLimTam");
            chkLimVer.Text = I18n.TXT("@CLASS_chkLimVer");
            btnClaDiv.Text = I18n.TXT("@CLASS_btnClaDiv");
        }
        private void CLASS_Load(object sender, EventArgs e)
        {
            // LIDX is reset here and LGRUPOS further down, and both must be reset before
            // monta_lv_classificacao reads them at the end of this method.
            LIDX = new List<int>();

            List<string> _layers = LayersToList();
            cbLayers.Items.Clear();
            foreach (string _layer in _layers)
            {
                cbLayers.Items.Add(_layer);
            }
            // The first visible layer is preselected, but both the combo and its button are then
            // disabled.
            if (cbLayers.Items.Count > 0) { cbLayers.SelectedIndex = 0; }
            btnLayers.Enabled = false;
            cbLayers.Enabled = false;
            cbTipo.Items.Clear();
            // Nine type options are added in a fixed order, and the first is selected.
            cbTipo.Items.Add(I18n.TXT("@CLASS_string1"));
            cbTipo.Items.Add(I18n.TXT("@CLASS_string2"));
            cbTipo.Items.Add(I18n.TXT("@CLASS_string3"));
            cbTipo.Items.Add(I18n.TXT("@CLASS_string4"));
            cbTipo.Items.Add(I18n.TXT("@CLASS_string5"));
            cbTipo.Items.Add(I18n.TXT("@CLASS_string6"));
            cbTipo.Items.Add(I18n.TXT("@CLASS_string7"));
            cbTipo.Items.Add(I18n.TXT("@CLASS_string8"));
            cbTipo.Items.Add(I18n.TXT("@CLASS_string9"));
            cbTipo.SelectedIndex = 0;

            // Each limit is stored as a string with a default. A non-numeric value makes
            // Convert.ToDecimal throw, and a value outside the control's Minimum/Maximum makes the
            // Value setter throw.
            nrLimQtd.Value = Convert.ToDecimal(AGE.AGENGINE.AGE_GETKEY("KLA_01", "2000"));
            nrLimTam.Value = Convert.ToDecimal(AGE.AGENGINE.AGE_GETKEY("KLA_02", "1024"));
            nrLimVer.Value = Convert.ToDecimal(AGE.AGENGINE.AGE_GETKEY("KLA_03", "10000"));

            // Only the exact string "1" counts as checked; any other stored value leaves the box
            // unchecked.
            if (AGE.AGENGINE.AGE_GETKEY("KLA_04", "0") == "1") { chkLimQtd.Checked = true; } else { chkLimQtd.Checked = false; }
            if (AGE.AGENGINE.AGE_GETKEY("KLA_05", "0") == "1") { chkLimTam.Checked = true; } else { chkLimTam.Checked = false; }
            if (AGE.AGENGINE.AGE_GETKEY("KLA_06", "0") == "1") { chkLimVer.Checked = true; } else { chkLimVer.Checked = false; }

            // The button is enabled when at least one of the three limits is checked, and each
            // numeric field below is enabled only together with its own check box.
            if (chkLimQtd.Checked == true || chkLimTam.Checked == true || chkLimVer.Checked == true) { btnClaDiv.Enabled = true; } else { btnClaDiv.Enabled = false; }

            if (chkLimQtd.Checked == true) { nrLimQtd.Enabled = true; } else { nrLimQtd.Enabled = false; }
            if (chkLimTam.Checked == true) { nrLimTam.Enabled = true; } else { nrLimTam.Enabled = false; }
            if (chkLimVer.Checked == true) { nrLimVer.Enabled = true; } else { nrLimVer.Enabled = false; }

            LGRUPOS = new List<GRUPOS_CLA>();

            // The palette starts as one copy of the file and gets ten more copies appended, so a
            // 20-line file gives 11 × 20 = 220 rows in the group list.
            PALETA_CORES = System.IO.File.ReadAllLines("c:\\teltano\\agrocad\\config\\COLORS_CFF.txt");
            List<string> cores_inv;
            cores_inv = PALETA_CORES.ToList();
            List<string> cores = PALETA_CORES.ToList();
            for (int i = 0; i < 10; i++)
            {
                cores_inv.AddRange(PALETA_CORES);
            }
            PALETA_CORES = cores_inv.ToArray();

            // AddRegAppTableRecord is called for both names before the list and the cascade are
            // built.
            AddRegAppTableRecord("AGKGROUP");
            AddRegAppTableRecord("AGKEXPORT");

            // The group list is built before the client/farm/plot combos.
            monta_lv_classificacao();
            monta_CFT();
        }
        public void monta_CFT()
        {
            // Every file in the folder is read, whatever its extension. The type and the names
            // come only from the file name, split on '#'.
            string[] _arquivos = System.IO.Directory.GetFiles("c:\\teltano\\agrocad\\config\\cft".Replace('\\', Path.DirectorySeparatorChar));
            // All four lists and the combos are emptied first, so calling this again after a
            // rename leaves no stale entries.
            _CLI = new List<List<string>>();
            _FAZ = new List<List<string>>();
            _TAL = new List<List<string>>();
            _CFT = new List<List<string>>();
            cbCLI.Items.Clear();
            cbFAZ.Items.Clear();
            cbTAL.Items.Clear();
            cbGLE.Items.Clear();
            foreach (string _arq in _arquivos)
            {
                List<string> _desregra = Path.GetFileNameWithoutExtension(_arq).ToUpper().Split('#').ToList();
                // Only CA files reach the client combo, and X-prefixed files match no branch, so
                // removed entries drop out here.
                if (_desregra[0] == "CA") // Cliente
                {
                    _CLI.Add(_desregra);
                    cbCLI.Items.Add(_desregra[1]);
                }
                // Farms and plots are only stored at this point; troca_CLI and troca_FAZ put the
                // ones for the current selection into their combos.
                if (_desregra[0] == "FA") // Fazenda
                {
                    _FAZ.Add(Path.GetFileNameWithoutExtension(_arq).ToUpper().Split('#').ToList());
                }
                if (_desregra[0] == "TA") // Talhão
                {
                    _TAL.Add(Path.GetFileNameWithoutExtension(_arq).ToUpper().Split('#').ToList());
                }
            }
            // Selecting the first client and cascading means any selection the caller had is lost;
            // the delete and add methods restore theirs afterwards.
            if (cbCLI.Items.Count > 0) { cbCLI.SelectedIndex = 0; troca_CLI(); }
            for (int _l = 0; _l <= 20; _l++)
            {
                // Numbers below 10 get a leading zero, so cbGLE holds the 21 entries "00" to "20"
                // (for example, 5 becomes "05").
                if (_l.ToString().Length == 1) { cbGLE.Items.Add("0" + _l.ToString()); } else { cbGLE.Items.Add(_l.ToString()); }
                cbGLE.SelectedIndex = 0;
            }
        }
        /// <summary>
        /// Removes a client by renaming CA#NAME.txt to CX#NAME.txt, so the entry can be restored by
        /// add_CLI. Its FA/TA files are not renamed; they simply stop showing because the client is
        /// no longer listed.
        /// </summary>
        public void del_CLI()
        {
            if (cbCLI.Text.Trim().ToUpper() != "")
            {
                // The index is taken before the rebuild, because monta_CFT resets the selection to
                // 0.
                int _idxcli = cbCLI.SelectedIndex;
                if (MessageBox.Show(I18n.TXT("@CLASS_string17") + cbCLI.Text.Trim().ToUpper() + "?", I18n.TXT("@CLASS_string18"), MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    string _pasta = @"c:\teltano\agrocad\config\cft\".Replace('\\', Path.DirectorySeparatorChar);
                    string _arq_entrada = _pasta + @"CA#" + cbCLI.Text.ToUpper().Trim() + ".txt";
                    string _arq_saida = _pasta + "CX#" + cbCLI.Text.ToUpper().Trim() + ".txt";
                    if (File.Exists(_arq_entrada))
                    {
                        // An older CX file with the same name is deleted first, because File.Move
                        // fails when the target already exists.
                        if (File.Exists(_arq_saida))
                        {
                            File.Delete(_arq_saida);
                        }
                        File.Move(_arq_entrada, _arq_saida);
                    }
                    monta_CFT();
                    // The same index is kept if it is still in range, otherwise the last client is
                    // selected. For example, with three clients and index 2 removed, two remain
                    // and index 1 is selected.
                    if (cbCLI.Items.Count > _idxcli)
                    {
                        cbCLI.SelectedIndex = _idxcli;
                    }
                    else
                    {
                        if (cbCLI.Items.Count > 0)
                        {
                            cbCLI.SelectedIndex = cbCLI.Items.Count - 1;
                        }
                    }
                    if (cbFAZ.Items.Count > 0)
                    {
                        cbFAZ.SelectedIndex = 0;
                    }
                    if (cbTAL.Items.Count > 0)
                    {
                        cbTAL.SelectedIndex = 0;
                    }
                }
            }
        }
        /// <summary>
        /// Removes a farm the same way by renaming FA#CLIENT#FARM.txt to FX#…; the file name is
        /// built from the current client text, so the client must be the farm's owner.
        /// </summary>
        public void del_FAZ()
        {
            if (cbFAZ.Text.Trim().ToUpper() != "")
            {
                int _idxcli = cbCLI.SelectedIndex;
                int _idxfaz = cbFAZ.SelectedIndex;
                if (MessageBox.Show(I18n.TXT("@CLASS_string19") + cbFAZ.Text.Trim().ToUpper() + "?", I18n.TXT("@CLASS_string20"), MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    string _pasta = @"c:\teltano\agrocad\config\cft\".Replace('\\', Path.DirectorySeparatorChar);
                    string _arq_entrada = _pasta + "FA#" + cbCLI.Text.ToUpper().Trim() + "#" + cbFAZ.Text.ToUpper().Trim() + ".txt";
                    string _arq_saida = _pasta + "FX#" + cbCLI.Text.ToUpper().Trim() + "#" + cbFAZ.Text.ToUpper().Trim() + ".txt";
                    if (File.Exists(_arq_entrada))
                    {
                        if (File.Exists(_arq_saida))
                        {
                            File.Delete(_arq_saida);
                        }
                        File.Move(_arq_entrada, _arq_saida);
                    }
                    monta_CFT();
                    // The client is restored before the farm index is checked, because monta_CFT
                    // has just selected client 0.
                    cbCLI.SelectedIndex = _idxcli;
                    if (cbFAZ.Items.Count > _idxfaz)
                    {
                        cbFAZ.SelectedIndex = _idxfaz;
                    }
                    else
                    {
                        if (cbFAZ.Items.Count > 0)
                        {
                            cbFAZ.SelectedIndex = cbFAZ.Items.Count - 1;
                        }
                    }

                    if (cbTAL.Items.Count > 0)
                    {
                        cbTAL.SelectedIndex = 0;
                    }
                }
            }
        }
        /// <summary>
        /// Removes a plot by renaming TA#CLIENT#FARM#PLOT.txt to TX#…, then restores the client and
        /// farm indices before the plot index is restored or clamped.
        /// </summary>
        public void del_TAL()
        {
            if (cbTAL.Text.Trim().ToUpper() != "")
            {
                int _idxcli = cbCLI.SelectedIndex;
                int _idxfaz = cbFAZ.SelectedIndex;
                int _idxtal = cbTAL.SelectedIndex;
                if (MessageBox.Show(I18n.TXT("@CLASS_string21") + cbTAL.Text.Trim().ToUpper() + "?", I18n.TXT("@CLASS_string22"), MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    string _pasta = @"c:\teltano\agrocad\config\cft\".Replace('\\', Path.DirectorySeparatorChar);
                    string _arq_entrada = _pasta + "TA#" + cbCLI.Text.ToUpper().Trim() + "#" + cbFAZ.Text.ToUpper().Trim() + "#" + cbTAL.Text.ToUpper().Trim() + ".txt";
                    string _arq_saida = _pasta + "TX#" + cbCLI.Text.ToUpper().Trim() + "#" + cbFAZ.Text.ToUpper().Trim() + "#" + cbTAL.Text.ToUpper().Trim() + ".txt";
                    if (File.Exists(_arq_entrada))
                    {
                        if (File.Exists(_arq_saida))
                        {
                            File.Delete(_arq_saida);
                        }
                        File.Move(_arq_entrada, _arq_saida);
                    }
                    monta_CFT();
                    cbCLI.SelectedIndex = _idxcli;
                    cbFAZ.SelectedIndex = _idxfaz;
                    if (cbTAL.Items.Count > _idxtal)
                    {
                        cbTAL.SelectedIndex = _idxtal;
                    }
                    else
                    {
                        if (cbTAL.Items.Count > 0)
                        {
                            cbTAL.SelectedIndex = cbTAL.Items.Count - 1;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a client only when its name is not empty and no active file exists. A CX file is
        /// renamed back, which keeps its contents; otherwise a new empty file is created.
        /// </summary>
        public void add_CLI()
        {
            string _pasta = @"c:\teltano\agrocad\config\cft\".Replace('\\', Path.DirectorySeparatorChar);
            string _arq_entrada = _pasta + @"CA#" + cbCLI.Text.ToUpper().Trim() + ".txt";
            string _arq_saida = _pasta + @"CX#" + cbCLI.Text.ToUpper().Trim() + ".txt";
            string _cli = cbCLI.Text.ToUpper().Trim();
            if (cbCLI.Text.ToUpper().Trim() != "" && !File.Exists(_arq_entrada))
            {
                if (File.Exists(_arq_saida))
                {
                    File.Move(_arq_saida, _arq_entrada);
                }
                else
                {
                    // Opening and closing a StreamWriter at once leaves an empty file that serves
                    // only as a name marker.
                    System.IO.StreamWriter novo_arquivo = new System.IO.StreamWriter(_arq_entrada);
                    novo_arquivo.Close();
                }
                monta_CFT();
                // The typed name is put back because monta_CFT has reselected the first client.
                cbCLI.Text = _cli;
            }
            // This runs even when nothing was added, so the farm and plot combos always follow the
            // current client text.
            troca_CLI();
        }
        /// <summary>
        /// Same add-or-restore steps as add_CLI for FA#CLIENT#FARM.txt, followed by troca_FAZ to
        /// refresh the plots.
        /// </summary>
        public void add_FAZ()
        {
            string _pasta = @"c:\teltano\agrocad\config\cft\".Replace('\\', Path.DirectorySeparatorChar);
            string _arq_entrada = _pasta + @"FA#" + cbCLI.Text.ToUpper().Trim() + "#" + cbFAZ.Text.ToUpper().Trim() + ".txt";
            string _arq_saida = _pasta + @"FX#" + cbCLI.Text.ToUpper().Trim() + "#" + cbFAZ.Text.ToUpper().Trim() + ".txt";
            string _cli = cbCLI.Text.ToUpper().Trim();
            string _faz = cbFAZ.Text.ToUpper().Trim();
            if (cbCLI.Text.ToUpper().Trim() != "" && cbFAZ.Text != "" && !File.Exists(_arq_entrada))
            {
                if (File.Exists(_arq_saida))
                {
                    File.Move(_arq_saida, _arq_entrada);
                }
                else
                {
                    System.IO.StreamWriter novo_arquivo = new System.IO.StreamWriter(_arq_entrada);
                    novo_arquivo.Close();
                }
                monta_CFT();
                cbCLI.Text = _cli;
                cbFAZ.Text = _faz;
            }
            troca_FAZ();
        }
        /// <summary>
        /// Same add-or-restore steps for TA#CLIENT#FARM#PLOT.txt. There is no cascade call
        /// afterwards, since plots have no dependent combo.
        /// </summary>
        public void add_TAL()
        {
            string _pasta = @"c:\teltano\agrocad\config\cft\".Replace('\\', Path.DirectorySeparatorChar);
            string _arq_entrada = _pasta + @"TA#" + cbCLI.Text.ToUpper().Trim() + "#" + cbFAZ.Text.ToUpper().Trim() + "#" + cbTAL.Text.ToUpper().Trim() + ".txt";
            string _arq_saida = _pasta + @"TX#" + cbCLI.Text.ToUpper().Trim() + "#" + cbFAZ.Text.ToUpper().Trim() + "#" + cbTAL.Text.ToUpper().Trim() + ".txt";
            string _cli = cbCLI.Text.ToUpper().Trim();
            string _faz = cbFAZ.Text.ToUpper().Trim();
            string _tal = cbTAL.Text.ToUpper().Trim();
            if (cbCLI.Text.ToUpper().Trim() != "" && cbFAZ.Text != "" && cbTAL.Text != "" && !File.Exists(_arq_entrada))
            {
                if (File.Exists(_arq_saida))
                {
                    File.Move(_arq_saida, _arq_entrada);
                }
                else
                {
                    System.IO.StreamWriter novo_arquivo = new System.IO.StreamWriter(_arq_entrada);
                    novo_arquivo.Close();
                }
                monta_CFT();
                cbCLI.Text = _cli;
                cbFAZ.Text = _faz;
                cbTAL.Text = _tal;
            }
        }
        /// <summary>
        /// Fills cbFAZ with the farms of the current client, then selects the first one and fills
        /// its plots. With no farms, both dependent combos are left empty.
        /// </summary>
        public void troca_CLI()
        {
            string _cli = cbCLI.Text;
            cbFAZ.Items.Clear();
            cbTAL.Items.Clear();
            cbFAZ.Text = "";
            cbTAL.Text = "";
            foreach (List<string> _i in _FAZ)
            {
                // The stored parts are upper case, so only the combo text needs ToUpper. The text
                // is not trimmed, so a trailing space makes every entry fail to match.
                if (_i[1] == cbCLI.Text.ToUpper())
                {
                    cbFAZ.Items.Add(_i[2]);
                }
            }
            if (cbFAZ.Items.Count > 0)
            {
                cbFAZ.SelectedIndex = 0;
                troca_FAZ();
            }
        }
        /// <summary>
        /// Fills cbTAL with the plots whose client and farm parts equal the current combo texts in
        /// upper case, then selects the first plot if any.
        /// </summary>
        public void troca_FAZ()
        {
            cbTAL.Items.Clear();
            cbTAL.Text = "";
            string _faz = cbFAZ.Text;
            foreach (List<string> _i in _TAL)
            {
                if (_i[1] == cbCLI.Text.ToUpper() && _i[2] == cbFAZ.Text.ToUpper())
                {
                    cbTAL.Items.Add(_i[3]);
                }
            }
            if (cbTAL.Items.Count > 0)
            {
                cbTAL.SelectedIndex = 0;
            }
        }
        public void monta_lv_classificacao()
        {
            // Clear() also removes the columns, which are then added again below, so the list can
            // be rebuilt any number of times.
            lvGrupos.Items.Clear();
            lvGrupos.Clear();

            // The palette that atualiza_legenda_classificacao returns replaces the field before
            // any rows are built, so it alone sets the row count.
            PALETA_CORES = atualiza_legenda_classificacao(PALETA_CORES);

            // BeginUpdate/EndUpdate put off redrawing until every row has been added.
            lvGrupos.BeginUpdate();
            lvGrupos.View = View.Details;

            // The three untitled columns are the color swatch, "+" and "-"; the seven titled ones
            // hold the group data shown further down.
            lvGrupos.Columns.Add("");
            lvGrupos.Columns.Add("");
            lvGrupos.Columns.Add("");
            lvGrupos.Columns.Add(I18n.TXT("@CLASS_string10"));
            lvGrupos.Columns.Add(I18n.TXT("@CLASS_string11"));
            lvGrupos.Columns.Add(I18n.TXT("@CLASS_string12"));
            lvGrupos.Columns.Add(I18n.TXT("@CLASS_string13"));
            lvGrupos.Columns.Add(I18n.TXT("@CLASS_string14"));
            lvGrupos.Columns.Add(I18n.TXT("@CLASS_string15"));
            lvGrupos.Columns.Add(I18n.TXT("@CLASS_string16"));

            lvGrupos.Columns[0].Width = 50;
            lvGrupos.Columns[1].Width = 25;
            lvGrupos.Columns[2].Width = 25;
            lvGrupos.Columns[3].Width = 120;
            lvGrupos.Columns[4].Width = 120;
            lvGrupos.Columns[5].Width = 120;
            lvGrupos.Columns[6].Width = 150;
            lvGrupos.Columns[7].Width = 150;
            lvGrupos.Columns[8].Width = 75;
            lvGrupos.Columns[9].Width = 75;

            lvGrupos.Columns[0].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[1].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[2].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[3].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[4].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[5].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[6].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[7].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[8].TextAlign = HorizontalAlignment.Center;
            lvGrupos.Columns[9].TextAlign = HorizontalAlignment.Center;

            for (int i = 0; i < PALETA_CORES.Length; i++)
            {
                // Each row is added in order right after the clear, so Items[i] is the row just
                // added for palette entry i.
                ListViewItem item = new ListViewItem(new string[] { "", "", "", "", "", "", "", "", "", "", "" });
                lvGrupos.Items.Add(item);
                // Without this, every subitem would take the item's style and the per-cell
                // background colors would not show.
                lvGrupos.Items[i].UseItemStyleForSubItems = false;

                // Each palette line is read as an AutoCAD color index and turned into RGB. A line
                // that is not an integer from 0 to 255 makes Convert.ToByte throw.
                Color _cor = System.Drawing.Color.FromArgb(Autodesk.AutoCAD.Colors.EntityColor.LookUpRgb(Convert.ToByte(PALETA_CORES[i])));
                lvGrupos.Items[i].SubItems[0].BackColor = _cor;
                lvGrupos.Items[i].SubItems[1].Text = "+";
                lvGrupos.Items[i].SubItems[1].BackColor = Color.LightGray;
                lvGrupos.Items[i].SubItems[2].Text = "-";
                lvGrupos.Items[i].SubItems[2].BackColor = Color.LightGray;
                // Only rows listed in LIDX get data. For example, with LIDX = [4, 7], row 7 shows
                // LGRUPOS[1] and the other rows show only the swatch, "+" and "-".
                if (LIDX.Contains(i))
                {
                    int _iidx = LIDX.IndexOf(i);

                    lvGrupos.Items[i].SubItems[3].Text = LGRUPOS[_iidx].ENTIDADES.ToString();
                    lvGrupos.Items[i].SubItems[4].Text = LGRUPOS[_iidx].VERTICES.ToString();
                    // The size column is an estimate from the group's entity and vertex counts,
                    // treated as polygons and shown with two decimals.
                    lvGrupos.Items[i].SubItems[5].Text = Teltano.GeoAPI.Utils.ShapefileSize(LGRUPOS[_iidx].ENTIDADES, LGRUPOS[_iidx].VERTICES, Teltano.GeoAPI.GeometryType.Polygon).ToString("0.00");
                    lvGrupos.Items[i].SubItems[6].Text = LGRUPOS[_iidx].CLIENTE.ToString();
                    lvGrupos.Items[i].SubItems[7].Text = LGRUPOS[_iidx].FAZENDA.ToString();
                    lvGrupos.Items[i].SubItems[8].Text = LGRUPOS[_iidx].TALHAO.ToString();
                    lvGrupos.Items[i].SubItems[9].Text = LGRUPOS[_iidx].GLEBA.ToString();
                }
            }

            lvGrupos.EndUpdate();
        }
        public List<string> LayersToList()
        {
            //return list with active layers!
            Autodesk.AutoCAD.ApplicationServices.Document activeDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Autodesk.AutoCAD.EditorInput.Editor editor = activeDocument.Editor;
            Autodesk.AutoCAD.DatabaseServices.Database db = activeDocument.Database;
            List<string> layersOn = new List<string>();
            // An open-close transaction reads the layer table of the active document; the names
            // are returned in layer-table order.
            using (Autodesk.AutoCAD.DatabaseServices.Transaction transaction = db.TransactionManager.StartOpenCloseTransaction())
            {
                Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = transaction.GetObject(db.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;

                foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId layerId in layerTable)
                {
                    Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerRcrd = transaction.GetObject(layerId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
                    // Layers that are turned off or frozen are skipped.
                    if (!layerRcrd.IsOff && !layerRcrd.IsFrozen)
                    {
                        layersOn.Add(layerRcrd.Name);
                    }
                }
            }
            return (layersOn);
        }
    }
}
