/*
 * Shows a dialog for a map coordinate grid with X spacing, Y spacing and text height, all in
 * metres. Each box change passes its value to AGENGINE.AGE_SETKEY under MGD_01, MGD_02 or MGD_03,
 * and Load reads them back through AGE_GETKEY. Desenhar stores DX, DY, HT and RETURN 1 in a new
 * AGENGINE._mapgridRet. Cancelar and Escape store a new one with only RETURN 0.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;

namespace AGE
{
    public class MAPGRID : Form
    {
        private Label lblEspX;
        private Label lblEspY;
        private Label lblHtxt;
        private NumericUpDown nrEspX;
        private NumericUpDown nrEspY;
        private NumericUpDown nrHtxt;
        private GroupBox grpMed;
        private Button btnDesenhar;
        private Button btnCancelar;
        private PictureBox pctGrade;
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Using the invariant culture keeps a dot in the stored texts, so 100 is written as
        /// "100.00".
        /// </summary>
        public static CultureInfo INVARIANT = CultureInfo.InvariantCulture;

        public MAPGRID()
        {
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            InitializeComponent();
            Text = AGK_Translation_Loader.I18n.TXT("@MAPGRID_MAPGRID");
            lblEspX.Text = AGK_Translation_Loader.I18n.TXT("@MAPGRID_lblEspX");
            lblEspY.Text = AGK_Translation_Loader.I18n.TXT("@MAPGRID_lblEspY");
            lblHtxt.Text = AGK_Translation_Loader.I18n.TXT("@MAPGRID_lblHtxt");
            btnDesenhar.Text = AGK_Translation_Loader.I18n.TXT("@MAPGRID_btnDesenhar");
            btnCancelar.Text = AGK_Translation_Loader.I18n.TXT("@MAPGRID_btnCancelar");
        }

        private void MAPGRID_Load(object sender, EventArgs e)
        {
            // The stored texts are parsed with the invariant culture, matching how the handlers
            // write them. Each assignment raises the box's ValueChanged handler, which writes the
            // value back under its key.
            nrEspX.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("MGD_01", "100"), MAPGRID.INVARIANT);
            nrEspY.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("MGD_02", "100"), MAPGRID.INVARIANT);
            nrHtxt.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("MGD_03", "5"), MAPGRID.INVARIANT);
        }

        /// <summary>
        /// Escape without modifiers cancels like Cancelar and then falls through to the base
        /// handling.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            //se a tecla esc for pressionada, o form é fechado com cancelar
            if (Control.ModifierKeys == Keys.None && keyData == Keys.Escape)
            {
                AGENGINE._mapgridRet = new MAPGRID_RET();
                AGENGINE._mapgridRet.RETURN = 0;
                DialogResult = DialogResult.Cancel;
                Close();
            }
            return base.ProcessDialogKey(keyData);
        }

        /// <summary>
        /// No Close call is made here. On a form shown with ShowDialog, setting DialogResult is
        /// enough to close it.
        /// </summary>
        private void btnDesenhar_Click(object sender, EventArgs e)
        {
            AGENGINE._mapgridRet = new MAPGRID_RET();
            AGENGINE._mapgridRet.DX = Convert.ToDouble(nrEspX.Value);
            AGENGINE._mapgridRet.DY = Convert.ToDouble(nrEspY.Value);
            AGENGINE._mapgridRet.HT = Convert.ToDouble(nrHtxt.Value);
            AGENGINE._mapgridRet.RETURN = 1;
            DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// The new object drops any DX, DY and HT left from an earlier run.
        /// </summary>
        private void btnCancelar_Click(object sender, EventArgs e)
        {
            AGENGINE._mapgridRet = new MAPGRID_RET();
            AGENGINE._mapgridRet.RETURN = 0;
            DialogResult = DialogResult.Cancel;
        }

        private void nrEspX_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                // If storing throws, the box goes back to 100, the same value Load falls back to.
                AGENGINE.AGE_SETKEY("MGD_01", nrEspX.Value.ToString("0.00", MAPGRID.INVARIANT));
            }
            catch
            {
                nrEspX.Value = Convert.ToDecimal(100);
            }
        }
        private void nrEspY_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                AGENGINE.AGE_SETKEY("MGD_02", nrEspY.Value.ToString("0.00", MAPGRID.INVARIANT));
            }
            catch
            {
                nrEspY.Value = Convert.ToDecimal(100);
            }
        }

        private void nrHtxt_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                AGENGINE.AGE_SETKEY("MGD_03", nrHtxt.Value.ToString("0.00", MAPGRID.INVARIANT));
            }
            catch
            {
                // The reset value 5 matches the Load fallback for MGD_03.
                nrHtxt.Value = Convert.ToDecimal(5);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// X and Y run from 1 to 100000 in steps of 10. Text height runs from 0.5 to 10000.
        /// </summary>
        private void InitializeComponent()
        {
            lblEspX = new Label();
            lblEspY = new Label();
            lblHtxt = new Label();
            nrEspX = new NumericUpDown();
            nrEspY = new NumericUpDown();
            nrHtxt = new NumericUpDown();
            grpMed = new GroupBox();
            btnDesenhar = new Button();
            btnCancelar = new Button();
            pctGrade = new PictureBox();
            ((System.ComponentModel.ISupportInitialize)nrEspX).BeginInit();
            ((System.ComponentModel.ISupportInitialize)nrEspY).BeginInit();
            ((System.ComponentModel.ISupportInitialize)nrHtxt).BeginInit();
            grpMed.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)pctGrade).BeginInit();
            SuspendLayout();
            // lblEspX
            lblEspX.AutoSize = true;
            lblEspX.Location = new Point(19, 39);
            lblEspX.Name = "lblEspX";
            lblEspX.Size = new Size(113, 22);
            lblEspX.TabIndex = 0;
            lblEspX.Text = "Grade X (m):";
            // lblEspY
            lblEspY.AutoSize = true;
            lblEspY.Location = new Point(19, 81);
            lblEspY.Name = "lblEspY";
            lblEspY.Size = new Size(113, 22);
            lblEspY.TabIndex = 1;
            lblEspY.Text = "Grade Y (m):";
            // lblHtxt
            lblHtxt.AutoSize = true;
            lblHtxt.Location = new Point(19, 126);
            lblHtxt.Name = "lblHtxt";
            lblHtxt.Size = new Size(92, 22);
            lblHtxt.TabIndex = 2;
            lblHtxt.Text = "Texto (m):";
            // nrEspX
            nrEspX.DecimalPlaces = 2;
            nrEspX.Increment = new decimal(new int[] { 10, 0, 0, 0 });
            nrEspX.Location = new Point(138, 37);
            nrEspX.Maximum = new decimal(new int[] { 100000, 0, 0, 0 });
            nrEspX.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            nrEspX.Name = "nrEspX";
            nrEspX.Size = new Size(94, 28);
            nrEspX.TabIndex = 3;
            nrEspX.TextAlign = HorizontalAlignment.Center;
            nrEspX.Value = new decimal(new int[] { 1, 0, 0, 0 });
            nrEspX.ValueChanged += new EventHandler(nrEspX_ValueChanged);
            // nrEspY
            nrEspY.DecimalPlaces = 2;
            nrEspY.Increment = new decimal(new int[] { 10, 0, 0, 0 });
            nrEspY.Location = new Point(138, 79);
            nrEspY.Maximum = new decimal(new int[] { 100000, 0, 0, 0 });
            nrEspY.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            nrEspY.Name = "nrEspY";
            nrEspY.Size = new Size(94, 28);
            nrEspY.TabIndex = 4;
            nrEspY.TextAlign = HorizontalAlignment.Center;
            nrEspY.Value = new decimal(new int[] { 5, 0, 0, 0 });
            nrEspY.ValueChanged += new EventHandler(nrEspY_ValueChanged);
            // nrHtxt
            nrHtxt.DecimalPlaces = 2;
            nrHtxt.Location = new Point(138, 124);
            nrHtxt.Maximum = new decimal(new int[] { 10000, 0, 0, 0 });
            nrHtxt.Minimum = new decimal(new int[] { 5, 0, 0, 65536 });
            nrHtxt.Name = "nrHtxt";
            nrHtxt.Size = new Size(94, 28);
            nrHtxt.TabIndex = 5;
            nrHtxt.TextAlign = HorizontalAlignment.Center;
            nrHtxt.Value = new decimal(new int[] { 1, 0, 0, 0 });
            nrHtxt.ValueChanged += new EventHandler(nrHtxt_ValueChanged);
            // grpMed
            grpMed.Controls.Add(nrEspX);
            grpMed.Controls.Add(nrHtxt);
            grpMed.Controls.Add(lblEspX);
            grpMed.Controls.Add(nrEspY);
            grpMed.Controls.Add(lblEspY);
            grpMed.Controls.Add(lblHtxt);
            grpMed.Location = new Point(401, 12);
            grpMed.Name = "grpMed";
            grpMed.Size = new Size(258, 171);
            grpMed.TabIndex = 6;
            grpMed.TabStop = false;
            grpMed.Text = "Medidas";
            // btnDesenhar
            btnDesenhar.Location = new Point(401, 268);
            btnDesenhar.Name = "btnDesenhar";
            btnDesenhar.Size = new Size(132, 47);
            btnDesenhar.TabIndex = 7;
            btnDesenhar.Text = "Desenhar";
            btnDesenhar.UseVisualStyleBackColor = true;
            btnDesenhar.Click += new EventHandler(btnDesenhar_Click);
            // btnCancelar
            btnCancelar.Location = new Point(539, 268);
            btnCancelar.Name = "btnCancelar";
            btnCancelar.Size = new Size(120, 47);
            btnCancelar.TabIndex = 8;
            btnCancelar.Text = "Cancelar";
            btnCancelar.UseVisualStyleBackColor = true;
            btnCancelar.Click += new EventHandler(btnCancelar_Click);
            // pctGrade
            pctGrade.Image = AGENGINE_DISTRIBUTION.Properties.Resources.MAPGRID;
            pctGrade.Location = new Point(12, 12);
            pctGrade.Name = "pctGrade";
            pctGrade.Size = new Size(372, 298);
            pctGrade.SizeMode = PictureBoxSizeMode.Zoom;
            pctGrade.TabIndex = 9;
            pctGrade.TabStop = false;
            // MAPGRID
            AutoScaleMode = AutoScaleMode.None;
            ClientSize = new Size(672, 327);
            ControlBox = false;
            Controls.Add(pctGrade);
            Controls.Add(btnCancelar);
            Controls.Add(btnDesenhar);
            Controls.Add(grpMed);
            Font = new Font("Microsoft Sans Serif", 10.8F, FontStyle.Regular, GraphicsUnit.Point, 0);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            Name = "MAPGRID";
            Text = "Grade de Coordenadas";
            Load += new EventHandler(MAPGRID_Load);
            ((System.ComponentModel.ISupportInitialize)nrEspX).EndInit();
            ((System.ComponentModel.ISupportInitialize)nrEspY).EndInit();
            ((System.ComponentModel.ISupportInitialize)nrHtxt).EndInit();
            grpMed.ResumeLayout(false);
            grpMed.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)pctGrade).EndInit();
            ResumeLayout(false);
        }
    }
}
