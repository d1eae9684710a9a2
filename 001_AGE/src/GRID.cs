/*
 * Shows a dialog that sets a grid cell size either as a side D in metres or as an area A in
 * hectares, and what to draw: grid, centroids or both. The two boxes are kept in step through A =
 * D² / 10000. Each edit passes the values and the draw choice to AGENGINE.AGE_SETKEY under GRD_01,
 * GRD_02 and GRD_03, and Load reads them back through AGE_GETKEY. Desenhar replaces
 * AGENGINE._gridRet with D, A, the draw code and RETURN 1, while Cancelar and Escape leave RETURN
 * 0.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;

namespace AGE
{
    public class GRID : Form
    {
        /// <summary>
        /// Every number stored under the GRD keys is formatted or parsed with this culture, so its
        /// text always uses a dot as the decimal separator.
        /// </summary>
        public static CultureInfo INVARIANT = CultureInfo.InvariantCulture;
        private PictureBox pctGrid;
        private Label lblD;
        private NumericUpDown nrD;
        private Label lblA;
        private NumericUpDown nrA;

        private Button btnDesenhar;
        private Button btnCancelar;
        private GroupBox grpDesenhar;
        private RadioButton rbAmbos;
        private RadioButton rbCentroide;
        private RadioButton rbGrade;
        private System.ComponentModel.IContainer components = null;
        public GRID()
        {

            // The culture is switched before the controls are built, and the translated texts then
            // replace the designer texts.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            InitializeComponent();
            Text = AGK_Translation_Loader.I18n.TXT("@GRID_GRID");
            lblD.Text = AGK_Translation_Loader.I18n.TXT("@GRID_lblD");
            lblA.Text = AGK_Translation_Loader.I18n.TXT("@GRID_lblA");
            btnDesenhar.Text = AGK_Translation_Loader.I18n.TXT("@GRID_btnDesenhar");
            btnCancelar.Text = AGK_Translation_Loader.I18n.TXT("@GRID_btnCancelar");
            grpDesenhar.Text = AGK_Translation_Loader.I18n.TXT("@GRID_grpDesenhar");
            rbGrade.Text = AGK_Translation_Loader.I18n.TXT("@GRID_rbGrade");
            rbCentroide.Text = AGK_Translation_Loader.I18n.TXT("@GRID_rbCentroide");
            rbAmbos.Text = AGK_Translation_Loader.I18n.TXT("@GRID_rbAmbos");
        }



        /// <summary>
        /// A is recomputed from D: D = 100 gives 100 × 100 / 10000 = 1, and D = 10 gives 0.01.
        /// Assigning nrA raises nrA_ValueChanged, which derives D back. ValueChanged fires only on
        /// a real change, so the echo ends once a recomputed value equals the current one.
        /// </summary>
        private void nrD_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                AGENGINE.AGE_SETKEY("GRD_01", nrD.Value.ToString("0.00", GRID.INVARIANT));
                Double Q = Convert.ToDouble(nrD.Value) * Convert.ToDouble(nrD.Value) / 10000;
                nrA.Value = Convert.ToDecimal(Q);
                AGENGINE.AGE_SETKEY("GRD_02", nrA.Value.ToString("0.00", GRID.INVARIANT));
            }
            catch
            {
                // D from 10 to 1000 m maps to A from 0.01 to 100 ha, which are nrA's limits. A
                // value outside a box's range makes the assignment throw, and both boxes are then
                // reset to the matching pair of 100 m and 1 ha.
                nrD.Value = Convert.ToDecimal(100);
                nrA.Value = Convert.ToDecimal(1);
            }
        }
        /// <summary>
        /// Escape with no modifier key cancels like Cancelar, and other keys go to the base
        /// handling.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            //se a tecla esc for pressionada, o form é fechado com cancelar
            if (Control.ModifierKeys == Keys.None && keyData == Keys.Escape)
            {
                AGENGINE._gridRet = new GRID_RET();
                AGENGINE._gridRet.RETURN = 0;
                DialogResult = DialogResult.Cancel;
                Close();
            }
            return base.ProcessDialogKey(keyData);
        }

        /// <summary>
        /// This is the inverse of nrD_ValueChanged: D = √(A × 10000), so A = 0.25 ha gives √2500 =
        /// 50 m.
        /// </summary>
        private void nrA_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                AGENGINE.AGE_SETKEY("GRD_02", nrA.Value.ToString("0.00", GRID.INVARIANT));
                Double Q = Math.Sqrt(Convert.ToDouble(nrA.Value) * 10000);
                nrD.Value = Convert.ToDecimal(Q);
                AGENGINE.AGE_SETKEY("GRD_01", nrD.Value.ToString("0.00", GRID.INVARIANT));
            }
            catch
            {
                nrD.Value = Convert.ToDecimal(100);
                nrA.Value = Convert.ToDecimal(1);
            }
        }

        private void btnDesenhar_Click(object sender, EventArgs e)
        {
            // These are the same codes that are stored under GRD_03: "0" grid, "1" centroids, "2"
            // both. The grid stays selected when neither other button is checked.
            string OQDES = "0";
            if (rbCentroide.Checked) OQDES = "1";
            if (rbAmbos.Checked) OQDES = "2";
            AGENGINE._gridRet = new GRID_RET();
            AGENGINE._gridRet.D = Convert.ToDouble(nrD.Value);
            AGENGINE._gridRet.A = Convert.ToDouble(nrA.Value);
            AGENGINE._gridRet.OQDES = OQDES;
            AGENGINE._gridRet.RETURN = 1;
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btnCancelar_Click(object sender, EventArgs e)
        {
            AGENGINE._gridRet = new GRID_RET();
            AGENGINE._gridRet.RETURN = 0;
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// Each assignment raises its ValueChanged handler, which recomputes the other box and
        /// writes both keys again.
        /// </summary>
        private void GRID_Load(object sender, EventArgs e)
        {
            nrA.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("GRD_02", "0.01"), GRID.INVARIANT);
            nrD.Value = Convert.ToDecimal(AGENGINE.AGE_GETKEY("GRD_01", "10.0"), GRID.INVARIANT);
            String rb = AGENGINE.AGE_GETKEY("GRD_03", "0");
            // An unknown stored code falls back to the grid option.
            switch (rb)
            {
                case "0": rbGrade.Checked = true; break;
                case "1": rbCentroide.Checked = true; break;
                case "2": rbAmbos.Checked = true; break;
                default: rbGrade.Checked = true; break;
            }
        }

        private void rbGrade_CheckedChanged(object sender, EventArgs e)
        {
            AGENGINE.AGE_SETKEY("GRD_03", "0");
        }

        private void rbCentroide_CheckedChanged(object sender, EventArgs e)
        {
            AGENGINE.AGE_SETKEY("GRD_03", "1");
        }

        private void rbAmbos_CheckedChanged(object sender, EventArgs e)
        {
            AGENGINE.AGE_SETKEY("GRD_03", "2");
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
        /// nrD steps by 0.1 between 10 and 1000, and nrA steps by 0.1 from a minimum of 0.01.
        /// </summary>
        private void InitializeComponent()
        {
            pctGrid = new PictureBox();
            lblD = new Label();
            nrD = new NumericUpDown();
            lblA = new Label();
            nrA = new NumericUpDown();
            btnDesenhar = new Button();
            btnCancelar = new Button();
            grpDesenhar = new GroupBox();
            rbGrade = new RadioButton();
            rbCentroide = new RadioButton();
            rbAmbos = new RadioButton();
            ((System.ComponentModel.ISupportInitialize)pctGrid).BeginInit();
            ((System.ComponentModel.ISupportInitialize)nrD).BeginInit();
            ((System.ComponentModel.ISupportInitialize)nrA).BeginInit();
            grpDesenhar.SuspendLayout();
            SuspendLayout();
            // pctGrid
            pctGrid.Image = AGENGINE_DISTRIBUTION.Properties.Resources.GRID;
            pctGrid.Location = new Point(12, 12);
            pctGrid.Name = "pctGrid";
            pctGrid.Size = new Size(462, 279);
            pctGrid.SizeMode = PictureBoxSizeMode.Zoom;
            pctGrid.TabIndex = 0;
            pctGrid.TabStop = false;
            // lblD
            lblD.AutoSize = true;
            lblD.Location = new Point(12, 310);
            lblD.Name = "lblD";
            lblD.Size = new Size(132, 22);
            lblD.TabIndex = 8;
            lblD.Text = "Medida [m] (D):";
            // nrD
            nrD.DecimalPlaces = 1;
            nrD.Increment = new decimal(new int[] { 1, 0, 0, 65536 });
            nrD.Location = new Point(148, 308);
            nrD.Maximum = new decimal(new int[] { 1000, 0, 0, 0 });
            nrD.Minimum = new decimal(new int[] { 10, 0, 0, 0 });
            nrD.Name = "nrD";
            nrD.Size = new Size(81, 28);
            nrD.TabIndex = 6;
            nrD.TextAlign = HorizontalAlignment.Center;
            nrD.Value = new decimal(new int[] { 10, 0, 0, 0 });
            nrD.ValueChanged += new EventHandler(nrD_ValueChanged);
            // lblA
            lblA.AutoSize = true;
            lblA.Location = new Point(254, 310);
            lblA.Name = "lblA";
            lblA.Size = new Size(117, 22);
            lblA.TabIndex = 9;
            lblA.Text = "Área [ha] (A):";
            // nrA
            nrA.DecimalPlaces = 2;
            nrA.Increment = new decimal(new int[] { 1, 0, 0, 65536 });
            nrA.Location = new Point(377, 308);
            nrA.Minimum = new decimal(new int[] { 1, 0, 0, 131072 });
            nrA.Name = "nrA";
            nrA.Size = new Size(97, 28);
            nrA.TabIndex = 7;
            nrA.TextAlign = HorizontalAlignment.Center;
            nrA.Value = new decimal(new int[] { 1, 0, 0, 131072 });
            nrA.ValueChanged += new EventHandler(nrA_ValueChanged);
            // btnDesenhar
            btnDesenhar.Font = new Font("Microsoft Sans Serif", 10.8F, FontStyle.Regular, GraphicsUnit.Point, 0);
            btnDesenhar.Location = new Point(184, 439);
            btnDesenhar.Name = "btnDesenhar";
            btnDesenhar.Size = new Size(162, 42);
            btnDesenhar.TabIndex = 11;
            btnDesenhar.Text = "Desenhar";
            btnDesenhar.UseVisualStyleBackColor = true;
            btnDesenhar.Click += new EventHandler(btnDesenhar_Click);
            // btnCancelar
            btnCancelar.DialogResult = DialogResult.Cancel;
            btnCancelar.Font = new Font("Microsoft Sans Serif", 10.8F, FontStyle.Regular, GraphicsUnit.Point, 0);
            btnCancelar.Location = new Point(352, 439);
            btnCancelar.Name = "btnCancelar";
            btnCancelar.Size = new Size(122, 42);
            btnCancelar.TabIndex = 10;
            btnCancelar.Text = "Cancelar";
            btnCancelar.UseVisualStyleBackColor = true;
            btnCancelar.Click += new EventHandler(btnCancelar_Click);
            // grpDesenhar
            grpDesenhar.Controls.Add(rbAmbos);
            grpDesenhar.Controls.Add(rbCentroide);
            grpDesenhar.Controls.Add(rbGrade);
            grpDesenhar.Location = new Point(16, 351);
            grpDesenhar.Name = "grpDesenhar";
            grpDesenhar.Size = new Size(458, 75);
            grpDesenhar.TabIndex = 12;
            grpDesenhar.TabStop = false;
            grpDesenhar.Text = "Desenhar";
            // rbGrade
            rbGrade.AutoSize = true;
            rbGrade.Location = new Point(16, 32);
            rbGrade.Name = "rbGrade";
            rbGrade.Size = new Size(81, 26);
            rbGrade.TabIndex = 0;
            rbGrade.TabStop = true;
            rbGrade.Text = "Grade";
            rbGrade.UseVisualStyleBackColor = true;
            rbGrade.CheckedChanged += new EventHandler(rbGrade_CheckedChanged);
            // rbCentroide
            rbCentroide.AutoSize = true;
            rbCentroide.Location = new Point(115, 32);
            rbCentroide.Name = "rbCentroide";
            rbCentroide.Size = new Size(118, 26);
            rbCentroide.TabIndex = 1;
            rbCentroide.TabStop = true;
            rbCentroide.Text = "Centróides";
            rbCentroide.UseVisualStyleBackColor = true;
            rbCentroide.CheckedChanged += new EventHandler(rbCentroide_CheckedChanged);
            // rbAmbos
            rbAmbos.AutoSize = true;
            rbAmbos.Location = new Point(253, 32);
            rbAmbos.Name = "rbAmbos";
            rbAmbos.Size = new Size(188, 26);
            rbAmbos.TabIndex = 2;
            rbAmbos.TabStop = true;
            rbAmbos.Text = "Grade e Centróides";
            rbAmbos.UseVisualStyleBackColor = true;
            rbAmbos.CheckedChanged += new EventHandler(rbAmbos_CheckedChanged);
            // GRID
            AutoScaleMode = AutoScaleMode.None;
            ClientSize = new Size(488, 499);
            ControlBox = false;
            Controls.Add(grpDesenhar);
            Controls.Add(btnDesenhar);
            Controls.Add(btnCancelar);
            Controls.Add(lblD);
            Controls.Add(nrD);
            Controls.Add(lblA);
            Controls.Add(nrA);
            Controls.Add(pctGrid);
            Font = new Font("Microsoft Sans Serif", 10.8F, FontStyle.Regular, GraphicsUnit.Point, 0);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            Name = "GRID";
            Text = "Grade de Coordenadas";
            Load += new EventHandler(GRID_Load);
            ((System.ComponentModel.ISupportInitialize)pctGrid).EndInit();
            ((System.ComponentModel.ISupportInitialize)nrD).EndInit();
            ((System.ComponentModel.ISupportInitialize)nrA).EndInit();
            grpDesenhar.ResumeLayout(false);
            grpDesenhar.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
