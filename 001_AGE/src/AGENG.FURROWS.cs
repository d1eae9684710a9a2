/*
 * Edits the settings for generating guide lines, crop lines and headland lines, restores them when
 * it opens and hands the chosen values to AGENGINE._furrowsRet before closing. FURROWS_Load
 * restores settings through Carregar_Parametros_Sulcacao, from AGE_GETKEY keys or, if that throws,
 * from a semicolon-separated default file. The three radio buttons pick a mode that swaps the
 * preview image and enables or disables the matching group boxes. The ValueChanged handlers keep
 * crop spacing equal to guide spacing divided by line count. Every closing button first writes the
 * current values back through Salvar_Parametros_Sulcacao, then builds a FURROWS_RET whose RETURN
 * code tells the caller which action was chosen.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Globalization;
using System.Threading;

namespace AGE
{

    public partial class FURROWS : Form
    {

        /// <summary>
        /// Must run InitializeComponent before the caption assignments, because the controls those
        /// lines use are created there.
        /// </summary>
        public FURROWS()
        {
            // Makes the UI thread use the invariant culture, so culture-dependent number
            // formatting and parsing on it always uses '.' as the decimal separator.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            InitializeComponent();

            // Overwrites every designer caption with the text that AGK_Translation_Loader.I18n.TXT
            // returns for its "@FURROWS_" key; the Portuguese designer texts remain only until
            // this point.
            Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_FURROWS");
            label1.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_label1");
            btnSair.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_btnSair");
            grpCroplines.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_grpCroplines");
            label2.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_label2");
            label3.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_label3");
            grpGuidelines.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_grpGuidelines");
            groupBox3.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_groupBox3");
            rbGC.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_rbGC");
            rbC.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_rbC");
            rbG.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_rbG");
            grpPredef.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_grpPredef");
            btnTornar.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_btnTornar");
            btnCarregar.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_btnCarregar");
            btnSalvar.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_btnSalvar");
            grpHead.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_grpHead");
            lblPassadas.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_lblPassadas");
            btnDentro.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_btnDentro");
            btnFora.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_btnFora");
            grpLinhas.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_grpLinhas");
            btnCriar.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_btnCriar");
            btnSelecionar.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_btnSelecionar");
            chkVertices.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_chkVertices");
            chkRound.Text = AGK_Translation_Loader.I18n.TXT("@FURROWS_chkRound");
        }
        /// <summary>
        /// Shared invariant format provider for writing and reading the stored setting strings, so
        /// a value such as 3.0000 round-trips regardless of the machine's culture.
        /// </summary>
        public static CultureInfo INVARIANT = CultureInfo.InvariantCulture;

        /// <summary>
        /// Handler for the "Criar" button in the internal-lines group; it returns RETURN 1 for
        /// either guide mode, or 2 for crop-only, together with the vertex-spacing limit.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            // Saves the settings before closing, so the next time the form opens it shows these
            // same values.
            Salvar_Parametros_Sulcacao();
            bool I = false;
            int UA = 1;
            // Maps the mode to the payload: guides only gives CropIncluded false and RETURN 1,
            // guides plus crop gives true and 1, crop only gives true and 2.
            if (rbGC.Checked) { I = true; UA = 1; }
            if (rbG.Checked) { I = false; UA = 1; }
            if (rbC.Checked) { I = true; UA = 2; }

            double MV = 0;
            // MinVertSpc stays 0 when the vertex-spacing checkbox is off; otherwise it takes the
            // box value, for example 3.00 becomes 3.0.
            if (chkVertices.Checked) MV = Convert.ToDouble(nrVertices.Value);

            // HeadLandsQtdLin is not set here, unlike the headland handlers; this payload carries
            // MinVertSpc instead.
            AGENGINE._furrowsRet = new FURROWS_RET
            {
                CropQtdLin = Convert.ToInt32(nrLinhas.Value),
                CropSpc = Convert.ToDouble(nrEspac.Value),
                CropIncluded = I,
                FurrowsSpc = Convert.ToDouble(nrEspCurvas.Value),
                MinVertSpc = MV,
                Round = chkRound.Checked,
                RETURN = UA
            };
            // Setting DialogResult to OK before Close tells a ShowDialog caller that _furrowsRet
            // holds a request.
            this.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// "Sair" button: saves the settings, then cancels with RETURN 0 and no other payload
        /// fields set.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            Salvar_Parametros_Sulcacao();
            AGENGINE._furrowsRet = new FURROWS_RET
            {
                RETURN = 0
            };
            this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Close();
        }
        /// <summary>
        /// Restores the last saved settings when the form first loads; the radio and ValueChanged
        /// handlers fire while the values are being assigned.
        /// </summary>
        private void FURROWS_Load(object sender, EventArgs e)
        {
            Carregar_Parametros_Sulcacao();
        }
        private void groupBox3_Enter(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Passes every mode and value control to AGENGINE.AE_SAVE_LINES, which receives them as a
        /// group for saving as a named preset.
        /// </summary>
        private void btnSalvar_Click(object sender, EventArgs e)
        {
            AGENGINE.AE_SAVE_LINES(rbG, rbGC, rbC, nrEspCurvas, nrLinhas, nrEspac, nrPassadas, nrVertices, chkVertices, chkRound);
        }

        private void pictureBox1_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Hands the same controls to AGENGINE.AE_LOAD_LINES, which can change their values
        /// directly, so the radio and ValueChanged handlers run as they would for user edits.
        /// </summary>
        private void btnCarregar_Click(object sender, EventArgs e)
        {
            AGENGINE.AE_LOAD_LINES(rbG, rbGC, rbC, nrEspCurvas, nrLinhas, nrEspac, nrPassadas, nrVertices, chkVertices, chkRound);
        }

        /// <summary>
        /// Handles Escape like the "Sair" button (RETURN 0, Cancel), but it does not save the
        /// current settings first.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            // Only a bare Escape counts; with a modifier such as Shift or Ctrl held, the key goes
            // straight to the base handling.
            if (Control.ModifierKeys == Keys.None && keyData == Keys.Escape)
            {
                AGENGINE._furrowsRet = new FURROWS_RET
                {
                    RETURN = 0
                };
                this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                this.Close();
            }
            // Still calls the base implementation after closing, so other dialog keys such as Tab
            // keep their normal behaviour.
            return base.ProcessDialogKey(keyData);
        }

        /// <summary>
        /// Crop-only layout: crop group and "Selecionar" enabled; guide, headland and internal-line
        /// groups disabled. CheckedChanged also fires when the button is cleared, and this handler
        /// does not test Checked.
        /// </summary>
        private void radioButton2_CheckedChanged(object sender, EventArgs e)
        {
            System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-C.png".Replace('\\', Path.DirectorySeparatorChar));
            pctLinhas.Image = OBJ_IMAGE;
            grpCroplines.Enabled = true;
            grpGuidelines.Enabled = false;
            btnSelecionar.Enabled = true;
            grpLinhas.Enabled = false;
            grpHead.Enabled = false;
        }

        /// <summary>
        /// Guides-only layout: crop group and "Selecionar" disabled; guide, headland and
        /// internal-line groups enabled. Like the other radio handlers, it applies its layout
        /// whichever way the check changed.
        /// </summary>
        private void radioButton1_CheckedChanged(object sender, EventArgs e)
        {
            System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-G.png".Replace('\\', Path.DirectorySeparatorChar));
            pctLinhas.Image = OBJ_IMAGE;
            grpCroplines.Enabled = false;
            grpGuidelines.Enabled = true;
            btnSelecionar.Enabled = false;
            grpLinhas.Enabled = true;
            grpHead.Enabled = true;
        }

        /// <summary>
        /// Guides-plus-crop layout: everything enabled except "Selecionar", which only the
        /// crop-only layout turns on.
        /// </summary>
        private void radioButton3_CheckedChanged(object sender, EventArgs e)
        {
            System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-GC.png".Replace('\\', Path.DirectorySeparatorChar));
            pctLinhas.Image = OBJ_IMAGE;
            grpCroplines.Enabled = true;
            grpGuidelines.Enabled = true;
            btnSelecionar.Enabled = false;
            grpLinhas.Enabled = true;
            grpHead.Enabled = true;
        }

        /// <summary>
        /// Recomputes crop spacing as guide spacing divided by line count. For example, 3 m and 2
        /// lines give 1.5 m, and 3 m and 3 lines give 1.0 m.
        /// </summary>
        private void nrLinhas_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (nrEspCurvas.Value > 0)
                {
                    int M = 0;
                    // M receives the remainder of the line count divided by 2, so it is 1 for odd
                    // counts and 0 for even counts.
                    int Q = Math.DivRem(Convert.ToInt32(nrLinhas.Value), 2, out M);
                    double V = (Convert.ToDouble(nrEspCurvas.Value) / (Convert.ToDouble(nrLinhas.Value) * 1));
                    if (M == 1) V = (Convert.ToDouble(nrEspCurvas.Value) / Convert.ToDouble(nrLinhas.Value));
                    // Setting nrEspac also fires its ValueChanged event, but that handler is
                    // empty, so no recursion follows.
                    nrEspac.Value = Convert.ToDecimal(V);
                }
            }
            catch
            {
                // The NumericUpDown setter throws if the quotient is below nrEspac's minimum of
                // 0.1, for example 0.1 m over 2 lines gives 0.05. The catch then puts the line
                // count back to 2.
                nrLinhas.Value = Convert.ToDecimal(2);
            }
        }

        /// <summary>
        /// Same crop-spacing recomputation as the line-count handler, triggered by a change to the
        /// guide spacing.
        /// </summary>
        private void nrEspCurvas_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (nrEspCurvas.Value > 0)
                {
                    int M = 0;
                    int Q = Math.DivRem(Convert.ToInt32(nrLinhas.Value), 2, out M);
                    double V = (Convert.ToDouble(nrEspCurvas.Value) / (Convert.ToDouble(nrLinhas.Value) * 1));
                    if (M == 1) V = (Convert.ToDouble(nrEspCurvas.Value) / Convert.ToDouble(nrLinhas.Value));
                    nrEspac.Value = Convert.ToDecimal(V);
                }
            }
            catch
            {
                // On failure, the guide spacing is reset to 0.1, the designer minimum for that
                // box.
                nrEspCurvas.Value = Convert.ToDecimal(0.1);
            }
        }

        /// <summary>
        /// Writes the mode and all values as strings through AGENGINE.AGE_SETKEY, under keys FUR_01
        /// to FUR_08; any exception is swallowed, so a failed save never blocks closing.
        /// </summary>
        public void Salvar_Parametros_Sulcacao()
        {
            try
            {
                // Stored mode codes: 0 means guides only, 1 guides plus crop, 2 crop only. These
                // differ from the RETURN codes that are sent to the caller.
                if (rbG.Checked) AGENGINE.AGE_SETKEY("FUR_01", "0");
                if (rbGC.Checked) AGENGINE.AGE_SETKEY("FUR_01", "1");
                if (rbC.Checked) AGENGINE.AGE_SETKEY("FUR_01", "2");
                // Decimal places match each box: four for the spacings, none for counts, and two
                // for vertex spacing.
                AGENGINE.AGE_SETKEY("FUR_02", nrEspCurvas.Value.ToString("0.0000", INVARIANT));
                AGENGINE.AGE_SETKEY("FUR_03", nrLinhas.Value.ToString("0", INVARIANT));
                AGENGINE.AGE_SETKEY("FUR_04", nrEspac.Value.ToString("0.0000", INVARIANT));
                AGENGINE.AGE_SETKEY("FUR_05", nrPassadas.Value.ToString("0", INVARIANT));
                AGENGINE.AGE_SETKEY("FUR_06", nrVertices.Value.ToString("0.00", INVARIANT));
                if (chkVertices.Checked) AGENGINE.AGE_SETKEY("FUR_07", "1"); else AGENGINE.AGE_SETKEY("FUR_07", "0");
                if (chkRound.Checked) AGENGINE.AGE_SETKEY("FUR_08", "1"); else AGENGINE.AGE_SETKEY("FUR_08", "0");
                return;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Reads the FUR_ keys back into the controls. If anything throws, for example an
        /// unparsable string or a value outside a box's range, it falls back to the default file
        /// and a recomputation.
        /// </summary>
        public void Carregar_Parametros_Sulcacao()
        {
            try
            {
                // Passes "1" as the second argument, the same as guides plus crop. Since each
                // branch compares the mode key separately, a value other than 0, 1 or 2 leaves the
                // designer mode selected.
                if (AGENGINE.AGE_GETKEY("FUR_01", "1") == "0")
                {
                    System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-G.png".Replace('\\', Path.DirectorySeparatorChar));
                    pctLinhas.Image = OBJ_IMAGE;
                    grpCroplines.Enabled = false;
                    grpGuidelines.Enabled = true;
                    btnSelecionar.Enabled = false;
                    grpLinhas.Enabled = true;
                    grpHead.Enabled = true;
                    rbG.Checked = true;
                }
                if (AGENGINE.AGE_GETKEY("FUR_01", "1") == "1")
                {
                    System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-GC.png".Replace('\\', Path.DirectorySeparatorChar));
                    pctLinhas.Image = OBJ_IMAGE;
                    grpCroplines.Enabled = true;
                    grpGuidelines.Enabled = true;
                    btnSelecionar.Enabled = false;
                    grpLinhas.Enabled = true;
                    grpHead.Enabled = true;
                    rbGC.Checked = true;
                }
                if (AGENGINE.AGE_GETKEY("FUR_01", "1") == "2")
                {
                    System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-C.png".Replace('\\', Path.DirectorySeparatorChar));
                    pctLinhas.Image = OBJ_IMAGE;
                    grpCroplines.Enabled = true;
                    grpGuidelines.Enabled = false;
                    btnSelecionar.Enabled = true;
                    grpLinhas.Enabled = false;
                    grpHead.Enabled = false;
                    rbC.Checked = true;
                }
                // Order matters: setting guide spacing and line count fires the recomputation, and
                // FUR_04 is assigned last, so the stored crop spacing wins over the computed one.
                nrEspCurvas.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("FUR_02", "3.0000"), INVARIANT);
                nrLinhas.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("FUR_03", "2"), INVARIANT);
                nrEspac.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("FUR_04", "1.5000"), INVARIANT);
                nrPassadas.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("FUR_05", "4"), INVARIANT);
                nrVertices.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("FUR_06", "3.0"), INVARIANT);
                // The checkbox and the enabled state of the vertex box are set together, because
                // CheckedChanged fires only when the check state actually changes.
                if (AGENGINE.AGE_GETKEY("FUR_07", "0") == "1")
                {
                    chkVertices.Checked = true;
                    nrVertices.Enabled = true;
                }
                else
                {
                    chkVertices.Checked = false;
                    nrVertices.Enabled = false;
                }
                if (AGENGINE.AGE_GETKEY("FUR_08", "0") == "1")
                {
                    chkRound.Checked = true;
                }
                else
                {
                    chkRound.Checked = false;
                }
                return;
            }
            catch
            {
                // Reached only when restoring from the keys fails. The first line of the default
                // file is read as semicolon-separated fields, if the file exists.
                if (File.Exists(@"c:\norvale\agengine\config\lin\default.lin") == true)
                {
                    using (StreamReader Fic = new StreamReader(@"c:\norvale\agengine\config\lin\default.lin"))
                    {
                        // Field layout: [0..2] flags for guides only, guides plus crop and crop
                        // only; [3] guide spacing; [4] line count; [5] crop spacing; [6] passes;
                        // [7] vertex spacing; [8] vertex flag; [9] round flag, if present.
                        string[] Linha = Fic.ReadLine().Split(';');
                        if (Convert.ToInt32(Linha[0], INVARIANT) == 1)
                        {
                            System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-G.png".Replace('\\', Path.DirectorySeparatorChar));
                            pctLinhas.Image = OBJ_IMAGE;
                            grpCroplines.Enabled = false;
                            grpGuidelines.Enabled = true;
                            btnSelecionar.Enabled = false;
                            grpLinhas.Enabled = true;
                            grpHead.Enabled = true;
                            rbG.Checked = true;
                        }
                        else
                        {
                            rbG.Checked = false;
                        }
                        if (Convert.ToInt32(Linha[1], INVARIANT) == 1)
                        {
                            System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-GC.png".Replace('\\', Path.DirectorySeparatorChar));
                            pctLinhas.Image = OBJ_IMAGE;
                            grpCroplines.Enabled = true;
                            grpGuidelines.Enabled = true;
                            btnSelecionar.Enabled = false;
                            grpLinhas.Enabled = true;
                            grpHead.Enabled = true;
                            rbGC.Checked = true;
                        }
                        else
                        {
                            rbGC.Checked = false;
                        }
                        if (Convert.ToInt32(Linha[2], INVARIANT) == 1)
                        {
                            System.Drawing.Image OBJ_IMAGE = System.Drawing.Image.FromFile(@"C:\Norvale\AGENGINE\IMAGES\LINES-C.png".Replace('\\', Path.DirectorySeparatorChar));
                            pctLinhas.Image = OBJ_IMAGE;
                            grpCroplines.Enabled = true;
                            grpGuidelines.Enabled = false;
                            btnSelecionar.Enabled = true;
                            grpLinhas.Enabled = false;
                            grpHead.Enabled = false;
                            rbC.Checked = true;
                        }
                        else
                        {
                            rbC.Checked = false;
                        }
                        // Values are parsed as invariant doubles and then converted to decimal, so
                        // a file value such as 1.5 assigns 1.5 exactly.
                        nrEspCurvas.Value = Convert.ToDecimal(Convert.ToDouble(Linha[3], INVARIANT));
                        nrLinhas.Value = Convert.ToDecimal(Convert.ToDouble(Linha[4], INVARIANT));
                        nrEspac.Value = Convert.ToDecimal(Convert.ToDouble(Linha[5], INVARIANT));
                        nrPassadas.Value = Convert.ToDecimal(Convert.ToDouble(Linha[6], INVARIANT));
                        nrVertices.Value = Convert.ToDecimal(Convert.ToDouble(Linha[7], INVARIANT));
                        if (Linha[8] == "1")
                        {
                            chkVertices.Checked = true;
                            nrVertices.Enabled = true;
                        }
                        else
                        {
                            chkVertices.Checked = false;
                            nrVertices.Enabled = false;
                        }
                        // The round flag is optional: a line with only nine fields leaves chkRound
                        // unchanged.
                        if (Linha.Length >= 10)
                        {
                            if (Linha[9] == "1")
                            {
                                chkRound.Checked = true;
                            }
                            else
                            {
                                chkRound.Checked = false;
                            }
                        }
                        Fic.Close();
                    }
                }
                // Runs whether or not the file existed. It overwrites crop spacing with the
                // quotient and resets vertex control to 3.0 with the checkbox off and the box
                // disabled.
                try
                {
                    if (nrEspCurvas.Value > 0)
                    {
                        int M = 0;
                        int Q = Math.DivRem(Convert.ToInt32(nrLinhas.Value), 2, out M);
                        double V = (Convert.ToDouble(nrEspCurvas.Value) / (Convert.ToDouble(nrLinhas.Value) * 1));
                        if (M == 1) V = (Convert.ToDouble(nrEspCurvas.Value) / Convert.ToDouble(nrLinhas.Value));
                        nrEspac.Value = Convert.ToDecimal(V);
                        // The reset sits inside the guide-spacing test, so it happens only when
                        // the division succeeded.
                        nrVertices.Value = Convert.ToDecimal(3.0);
                        chkVertices.Checked = false;
                        nrVertices.Enabled = false;
                    }
                }
                catch
                {
                    // The same fallback as the guide-spacing handler, if the quotient or another
                    // assignment is out of range.
                    nrEspCurvas.Value = Convert.ToDecimal(0.1);
                }
            }
        }
        /// <summary>
        /// "Criar Para Fora" headland button: RETURN 3, with positive guide spacing and the pass
        /// count as HeadLandsQtdLin.
        /// </summary>
        private void button3_Click(object sender, EventArgs e)
        {
            Salvar_Parametros_Sulcacao();
            bool I = false;
            int UA = 3;
            if (rbGC.Checked) { I = true; }
            if (rbG.Checked) { I = false; }
            // In crop-only mode the code switches RETURN to 2, although that layout disables the
            // headland group holding this button.
            if (rbC.Checked) { I = true; UA = 2; }
            AGENGINE._furrowsRet = new FURROWS_RET
            {
                CropQtdLin = Convert.ToInt32(nrLinhas.Value),
                CropSpc = Convert.ToDouble(nrEspac.Value),
                CropIncluded = I,
                FurrowsSpc = Convert.ToDouble(nrEspCurvas.Value),
                HeadLandsQtdLin = Convert.ToInt32(nrPassadas.Value),
                Round = chkRound.Checked,
                RETURN = UA
            };
            this.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// "Criar Para Dentro": the same as the outward handler except that FurrowsSpc is negated,
        /// so 3 m is sent as -3.
        /// </summary>
        private void button4_Click(object sender, EventArgs e)
        {
            Salvar_Parametros_Sulcacao();
            bool I = false;
            int UA = 3;
            if (rbGC.Checked) { I = true; }
            if (rbG.Checked) { I = false; }
            if (rbC.Checked) { I = true; UA = 2; }
            // The negation is done on the decimal before conversion, for example 0 - 3.0000 gives
            // -3.0.
            AGENGINE._furrowsRet = new FURROWS_RET
            {
                CropQtdLin = Convert.ToInt32(nrLinhas.Value),
                CropSpc = Convert.ToDouble(nrEspac.Value),
                CropIncluded = I,
                FurrowsSpc = Convert.ToDouble(0 - nrEspCurvas.Value),
                HeadLandsQtdLin = Convert.ToInt32(nrPassadas.Value),
                Round = chkRound.Checked,
                RETURN = UA
            };
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Hands the controls to AGENGINE.AE_DEFAULT_LINES, which receives them to make the current
        /// values the default preset.
        /// </summary>
        private void btnTornar_Click(object sender, EventArgs e)
        {
            AGENGINE.AE_DEFAULT_LINES(rbG, rbGC, rbC, nrEspCurvas, nrLinhas, nrEspac, nrPassadas, nrVertices, chkVertices, chkRound);
        }

        /// <summary>
        /// Builds the outward headland payload without saving the settings first and without the
        /// Round flag; no control in the designer subscribes to it.
        /// </summary>
        private void pictureBox3_Click(object sender, EventArgs e)
        {
            bool I = false;
            int UA = 3;
            if (rbGC.Checked) { I = true; }
            if (rbG.Checked) { I = false; }
            if (rbC.Checked) { I = true; UA = 2; }
            AGENGINE._furrowsRet = new FURROWS_RET
            {
                CropQtdLin = Convert.ToInt32(nrLinhas.Value),
                CropSpc = Convert.ToDouble(nrEspac.Value),
                CropIncluded = I,
                FurrowsSpc = Convert.ToDouble(nrEspCurvas.Value),
                HeadLandsQtdLin = Convert.ToInt32(nrPassadas.Value),
                RETURN = UA
            };
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Inward variant of the handler above, with negated guide spacing, no save and no Round
        /// flag; like it, no control is wired to it.
        /// </summary>
        private void pictureBox1_Click_1(object sender, EventArgs e)
        {
            bool I = false;
            int UA = 3;
            if (rbGC.Checked) { I = true; }
            if (rbG.Checked) { I = false; }
            if (rbC.Checked) { I = true; UA = 2; }
            AGENGINE._furrowsRet = new FURROWS_RET
            {
                CropQtdLin = Convert.ToInt32(nrLinhas.Value),
                CropSpc = Convert.ToDouble(nrEspac.Value),
                CropIncluded = I,
                FurrowsSpc = Convert.ToDouble(0 - nrEspCurvas.Value),
                HeadLandsQtdLin = Convert.ToInt32(nrPassadas.Value),
                RETURN = UA
            };
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void pictureBox2_Click(object sender, EventArgs e)
        {

        }

        private void pctHead_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Crop-only confirm button, enabled only in that layout. It sends the same RETURN codes as
        /// "Criar" but leaves MinVertSpc unset.
        /// </summary>
        private void btnSelecionar_Click(object sender, EventArgs e)
        {
            Salvar_Parametros_Sulcacao();
            bool I = false;
            int UA = 1;
            if (rbGC.Checked) { I = true; UA = 1; }
            if (rbG.Checked) { I = false; UA = 1; }
            if (rbC.Checked) { I = true; UA = 2; }
            AGENGINE._furrowsRet = new FURROWS_RET
            {
                CropQtdLin = Convert.ToInt32(nrLinhas.Value),
                CropSpc = Convert.ToDouble(nrEspac.Value),
                CropIncluded = I,
                FurrowsSpc = Convert.ToDouble(nrEspCurvas.Value),
                Round = chkRound.Checked,
                RETURN = UA,
            };
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void nrEspac_ValueChanged(object sender, EventArgs e)
        {

        }

        private void nrPassadas_ValueChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Keeps the vertex-spacing box enabled exactly while its checkbox is ticked; the load code
        /// sets both by hand because it may not trigger this handler.
        /// </summary>
        private void chkVertices_CheckedChanged(object sender, EventArgs e)
        {
            if (chkVertices.Checked) nrVertices.Enabled = true; else nrVertices.Enabled = false;
        }
    }
}
