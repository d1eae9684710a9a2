/*
 * Shows the thematic classes held in AGENGINE.FAIXAS_TEMATICAS.THEMEDATA as a legend table and
 * also draws the same legend into a PNG file. On load, the shared class list is sorted by label
 * and each label is mapped to a translated description and a size option. The table gets one row
 * per description segment, with counts, vertices and the ShapefileSize estimate on the first row
 * only. The bitmap is sized from the table's row count, so the table must be filled first. The
 * caller learns which button closed the form from AGENGINE._legendaRet, because every exit sets
 * DialogResult.OK.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using System.Threading;
using System.Globalization;
using Teltano.GeoAPI;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.Drawing.Drawing2D;

namespace AGE {
    /// <summary>
    /// The list view rows and the bitmap rows follow the same layout: one colored first row per
    /// class, followed by more rows for extra description segments.
    /// </summary>
    public class LEGENDA : Form
    {
        private ListView lvLegenda;
        private IContainer components = null;
        private Button btnFechar;
        private Button btnInserir;
        private Button btnRetornar;

        public LEGENDA()
        {
            // Changes the culture of the whole calling thread, not only this form, so every later
            // number formatting on it, such as "0.0000", uses a period as the decimal separator.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            InitializeComponent();
            // Each caption is set after InitializeComponent so the translated text replaces the
            // designer defaults.
            this.Text = AGK_Translation_Loader.I18n.TXT("@LEGENDA_LEGENDA");
            this.btnInserir.Text = AGK_Translation_Loader.I18n.TXT("@LEGENDA_btnInserir");
            this.btnRetornar.Text = AGK_Translation_Loader.I18n.TXT("@LEGENDA_btnRetornar");
            this.btnFechar.Text = AGK_Translation_Loader.I18n.TXT("@LEGENDA_btnFechar");
        }

        private void LEGENDA_Load(object sender, EventArgs e)
        {
            lvLegenda.View = View.Details;

            lvLegenda.Columns.Add(AGK_Translation_Loader.I18n.TXT("@LEGENDA_string1"));
            lvLegenda.Columns.Add(AGK_Translation_Loader.I18n.TXT("@LEGENDA_string2"));
            lvLegenda.Columns.Add(AGK_Translation_Loader.I18n.TXT("@LEGENDA_string3"));
            lvLegenda.Columns.Add(AGK_Translation_Loader.I18n.TXT("@LEGENDA_string4"));
            lvLegenda.Columns.Add(AGK_Translation_Loader.I18n.TXT("@LEGENDA_string5"));
            lvLegenda.Columns[0].Width = 75;
            lvLegenda.Columns[1].Width = 300;
            lvLegenda.Columns[2].Width = 150;
            lvLegenda.Columns[3].Width = 150;
            lvLegenda.Columns[4].Width = 150;
            // Replaces the shared list with a copy sorted by Label, so both loops below and any
            // other code reading THEMEDATA afterwards see the sorted order.
            AGENGINE.FAIXAS_TEMATICAS.THEMEDATA = AGENGINE.FAIXAS_TEMATICAS.THEMEDATA.OrderBy(i => i.Label).ToList();
            // A blank first row, which the bitmap height calculation later subtracts from the row
            // count.
            lvLegenda.Items.Add(new ListViewItem(new string[] { "", "", "", "", "" }));
            for (int i = 0; i < AGENGINE.FAIXAS_TEMATICAS.THEMEDATA.Count; i++)
            {
                string descricao = AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].Label;
                // Labels not matched by the switch keep option 1 and show the raw label as their
                // description.
                int OpcaoTamanho = 1;// 0: hibrida 1: points,lines 2: polygons

                switch (AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].Label)
                {
                    case "BEX":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string6");
                        OpcaoTamanho = 2;
                        break;
                    case "ADA":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string7");
                        OpcaoTamanho = 1;
                        break;
                    case "LAB":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string8");
                        OpcaoTamanho = 1;
                        break;
                    case "CAB":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string9");
                        OpcaoTamanho = 1;
                        break;
                    case "BIP":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string10");
                        OpcaoTamanho = 2;
                        break;
                    case "BIN":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string11");
                        OpcaoTamanho = 2;
                        break;
                    case "HBE":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string12");
                        OpcaoTamanho = 1;
                        break;
                    case "HBI":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string13");
                        OpcaoTamanho = 1;
                        break;
                    case "FLG":
                        descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string14");
                        OpcaoTamanho = 0;
                        break;
                }

                // A description may hold several segments separated by '|', one per row. The
                // appended empty string adds a blank separator row after each class, which makes
                // every class take segments + 1 rows.
                string[] sdescricao = descricao.Split('|');
                List<string> sListdescricao = sdescricao.ToList();
                sListdescricao.Add("");
                int d = sListdescricao.Count();

                // Both counts are formatted without decimals and parsed back to int, so the size
                // estimate uses the same whole numbers the table shows.
                string items = (AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].Items).ToString("0");
                string vertices = (AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].Vertices).ToString("0");
                double size = 0;
                int numItems = Convert.ToInt32(items);
                int numVertices = Convert.ToInt32(vertices);
                // The option decides which argument pair of ShapefileSize receives the counts:
                // option 2 fills the first two, option 1 the third and fourth, and option 0 passes
                // only the item count as the fifth.
                switch (OpcaoTamanho)
                {
                    case 0:
                        size = Utils.ShapefileSize(0, 0, 0, 0, numItems);
                        break;
                    case 1:
                        size = Utils.ShapefileSize(0, 0, numItems, numVertices, 0);
                        break;
                    case 2:
                        size = Utils.ShapefileSize(numItems, numVertices, 0, 0, 0);
                        break;
                }
                string ssize = size.ToString("0.0000");
                int primeiraLinha = lvLegenda.Items.Count;
                // Items, vertices and size are cleared after the first pass, so only a class's
                // first row shows numbers and its extra segment rows leave those columns empty.
                foreach (string str in sListdescricao)
                {
                    lvLegenda.Items.Add(new ListViewItem(new string[] { "", str, items, vertices, ssize }));
                    items = "";
                    vertices = "";
                    ssize = "";
                }
                // primeiraLinha is the class's first row, taken before its rows were added. Item
                // style must be off, or the subitem BackColor is ignored.
                lvLegenda.Items[primeiraLinha].UseItemStyleForSubItems = false;
                lvLegenda.Items[primeiraLinha].SubItems[0].BackColor = AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].COR;
            }

            ///////imagem////////////
            int altLinha = 30;
            // When there are no classes, no image is drawn and no legend file is written.
            int quantLinhas = AGENGINE.FAIXAS_TEMATICAS.THEMEDATA.Count;
            if (quantLinhas > 0)
            {
                // Height reserves (segments + 1) rows per class, counting segments in each class's
                // description as listed above (all list rows except the blank first one), plus
                // eight fixed rows. Example: 3 classes with one segment give 30 * 3 * 2 + 240 = 420 px.
                Bitmap _legend = new Bitmap(1500, altLinha * (lvLegenda.Items.Count - 1) + (altLinha * 8), PixelFormat.Format32bppPArgb);
                Graphics _legendGraphics = Graphics.FromImage(_legend);
                _legendGraphics.Clear(Color.White);
                StringFormat format = new StringFormat();
                format.Alignment = StringAlignment.Near; format.LineAlignment = StringAlignment.Center;
                _legendGraphics.SmoothingMode = SmoothingMode.AntiAlias;
                _legendGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
                _legendGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
                _legendGraphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;

                // The header row starts at y = 4 * 30 = 120. The title is drawn later in the 30 px
                // row at the top.
                int y = altLinha * 3; y += altLinha;
                RectangleF _rectCor = new RectangleF((float)30, (float)y, (float)60, (float)30);
                _legendGraphics.DrawString((AGK_Translation_Loader.I18n.TXT("@LEGENDA_string1").ToUpper()), new Font("Tahoma", 14), Brushes.Black, _rectCor, format);
                RectangleF rectEstilo = new RectangleF((float)200, (float)y, (float)600, (float)30);
                _legendGraphics.DrawString((AGK_Translation_Loader.I18n.TXT("@LEGENDA_string2").ToUpper()), new Font("Tahoma", 14), Brushes.Black, rectEstilo, format);
                RectangleF rectClasses = new RectangleF((float)800, (float)y, (float)200, (float)30);
                _legendGraphics.DrawString((AGK_Translation_Loader.I18n.TXT("@LEGENDA_string3").ToUpper()), new Font("Tahoma", 14), Brushes.Black, rectClasses, format);
                RectangleF rectVertices = new RectangleF((float)1000, (float)y, (float)200, (float)30);
                _legendGraphics.DrawString((AGK_Translation_Loader.I18n.TXT("@LEGENDA_string4").ToUpper()), new Font("Tahoma", 14), Brushes.Black, rectVertices, format);
                RectangleF rectNumero = new RectangleF((float)1200, (float)y, (float)600, (float)30);
                _legendGraphics.DrawString((AGK_Translation_Loader.I18n.TXT("@LEGENDA_string5").ToUpper()), new Font("Tahoma", 14), Brushes.Black, rectNumero, format);
                // After the header, y is 150. The loop adds 30 before each class, so the first
                // class is drawn at 180, leaving one empty row below the header.
                y = y + altLinha;

                for (int i = 0; i < AGENGINE.FAIXAS_TEMATICAS.THEMEDATA.Count; i++)
                {
                    string descricao = AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].Label;
                    int OpcaoTamanho = 1;// 0: hibrida 1: points,lines 2: polygons
                    // This mapping repeats the one in the table loop. Both switches must change
                    // together, or the image and the table will show different descriptions and
                    // sizes.
                    switch (AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].Label)
                    {
                        case "BEX":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string6");
                            OpcaoTamanho = 2;
                            break;
                        case "ADA":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string7");
                            OpcaoTamanho = 1;
                            break;
                        case "LAB":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string8");
                            OpcaoTamanho = 1;
                            break;
                        case "CAB":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string9");
                            OpcaoTamanho = 1;
                            break;
                        case "BIP":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string10");
                            OpcaoTamanho = 2;
                            break;
                        case "BIN":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string11");
                            OpcaoTamanho = 2;
                            break;
                        case "HBE":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string12");
                            OpcaoTamanho = 1;
                            break;
                        case "HBI":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string13");
                            OpcaoTamanho = 1;
                            break;
                        case "FLG":
                            descricao = AGK_Translation_Loader.I18n.TXT("@LEGENDA_string14");
                            OpcaoTamanho = 0;
                            break;
                    }
                    string items = (AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].Items).ToString("0");
                    string vertices = (AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].Vertices).ToString("0");
                    double size = 0;
                    int numItems = Convert.ToInt32(items);
                    int numVertices = Convert.ToInt32(vertices);
                    switch (OpcaoTamanho)
                    {
                        case 0:
                            size = Utils.ShapefileSize(0, 0, 0, 0, numItems);
                            break;
                        case 1:
                            size = Utils.ShapefileSize(0, 0, numItems, numVertices, 0);
                            break;
                        case 2:
                            size = Utils.ShapefileSize(numItems, numVertices, 0, 0, 0);
                            break;
                    }
                    string ssize = size.ToString("0.0000");
                    // Advancing before each class puts an empty row between classes. Example: a
                    // class with one segment drawn at 180 leaves y at 210, and the next class
                    // starts at 240.
                    y = y + altLinha;
                    SolidBrush solidBrush = new SolidBrush(AGENGINE.FAIXAS_TEMATICAS.THEMEDATA[i].COR);
                    Rectangle rectCor = new Rectangle((int)30, (int)y, (int)60, (int)30);
                    _legendGraphics.FillRectangle(solidBrush, rectCor);
                    // The split has no extra empty segment here, because the gap between classes
                    // comes from the advance above. With S = segments + 1 summed over all classes,
                    // drawing ends at 150 + 30 * S, inside the bitmap's 240 + 30 * S height.
                    string[] sdes = descricao.Split('|');
                    foreach (string des in sdes)
                    {
                        rectEstilo = new RectangleF((float)200, (float)y, (float)600, (float)30);
                        _legendGraphics.DrawString(des, new Font("Tahoma", 14), Brushes.Black, rectEstilo, format);
                        rectClasses = new RectangleF((float)800, (float)y, (float)200, (float)30);
                        _legendGraphics.DrawString(items, new Font("Tahoma", 14), Brushes.Black, rectClasses, format);
                        rectVertices = new RectangleF((float)1000, (float)y, (float)200, (float)30);
                        _legendGraphics.DrawString(vertices, new Font("Tahoma", 14), Brushes.Black, rectVertices, format);
                        rectNumero = new RectangleF((float)1200, (float)y, (float)200, (float)30);
                        _legendGraphics.DrawString(ssize, new Font("Tahoma", 14), Brushes.Black, rectNumero, format);
                        items = "";
                        vertices = "";
                        ssize = "";
                        y = y + altLinha;
                    }
                }
                // The title goes in the first row band at y = 30, above the header.
                RectangleF titulo = new RectangleF((float)30, (float)altLinha, (float)500, (float)(altLinha));
                _legendGraphics.DrawString((AGK_Translation_Loader.I18n.TXT("@LEGENDA_string15")), new Font("Tahoma", 16), Brushes.Black, titulo, format);
                // Backslashes in the literal path are replaced with the platform directory
                // separator before saving.
                _legend.Save(@"c:\\teltano\\agengine\\data\\legend.png".Replace('\\', System.IO.Path.DirectorySeparatorChar));
            }
        }

        /// <summary>
        /// Wired to btnFechar; result 0.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            // The result is stored before closing so the caller can read it once ShowDialog
            // returns.
            AGENGINE._legendaRet = new LEGENDA_RET { RETURN = 0 };
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Escape with no modifier keys closes the form the same way as btnRetornar, with result
        /// -1. Other keys are passed to the base handling unchanged.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {

            if (ModifierKeys == Keys.None && keyData == Keys.Escape)
            {
                AGENGINE._legendaRet = new LEGENDA_RET { RETURN = -1 };
                this.DialogResult = DialogResult.OK;
                this.Close();
            }

            return base.ProcessDialogKey(keyData);
        }

        /// <summary>
        /// Result 1 tells the caller to insert the legend.
        /// </summary>
        private void btnInserir_Click(object sender, EventArgs e)
        {
            AGENGINE._legendaRet = new LEGENDA_RET { RETURN = 1 };
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Wired to btnRetornar; result -1.
        /// </summary>
        private void button1_Click_1(object sender, EventArgs e)
        {
            AGENGINE._legendaRet = new LEGENDA_RET { RETURN = -1 };
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        protected override void Dispose(bool disposing)
        {
            // Only disposes the designer container when called from Dispose(), not from the
            // finalizer.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.lvLegenda = new System.Windows.Forms.ListView();
            this.btnFechar = new System.Windows.Forms.Button();
            this.btnInserir = new System.Windows.Forms.Button();
            this.btnRetornar = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // lvLegenda
            // 
            this.lvLegenda.BackColor = System.Drawing.SystemColors.Control;
            this.lvLegenda.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.lvLegenda.FullRowSelect = true;
            this.lvLegenda.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.lvLegenda.HideSelection = false;
            this.lvLegenda.Location = new System.Drawing.Point(15, 16);
            this.lvLegenda.Margin = new System.Windows.Forms.Padding(4);
            this.lvLegenda.MultiSelect = false;
            this.lvLegenda.Name = "lvLegenda";
            this.lvLegenda.Size = new System.Drawing.Size(848, 451);
            this.lvLegenda.TabIndex = 0;
            this.lvLegenda.UseCompatibleStateImageBehavior = false;
            // 
            // btnFechar
            // 
            this.btnFechar.Location = new System.Drawing.Point(774, 475);
            this.btnFechar.Margin = new System.Windows.Forms.Padding(4);
            this.btnFechar.Name = "btnFechar";
            this.btnFechar.Size = new System.Drawing.Size(89, 35);
            this.btnFechar.TabIndex = 1;
            this.btnFechar.Text = "Sair";
            this.btnFechar.UseVisualStyleBackColor = true;
            this.btnFechar.Click += new System.EventHandler(this.button1_Click);
            // 
            // btnInserir
            // 
            this.btnInserir.Location = new System.Drawing.Point(438, 475);
            this.btnInserir.Margin = new System.Windows.Forms.Padding(4);
            this.btnInserir.Name = "btnInserir";
            this.btnInserir.Size = new System.Drawing.Size(189, 35);
            this.btnInserir.TabIndex = 2;
            this.btnInserir.Text = "Inserir Legenda";
            this.btnInserir.UseVisualStyleBackColor = true;
            this.btnInserir.Click += new System.EventHandler(this.btnInserir_Click);
            // 
            // btnRetornar
            // 
            this.btnRetornar.Location = new System.Drawing.Point(635, 475);
            this.btnRetornar.Margin = new System.Windows.Forms.Padding(4);
            this.btnRetornar.Name = "btnRetornar";
            this.btnRetornar.Size = new System.Drawing.Size(131, 35);
            this.btnRetornar.TabIndex = 3;
            this.btnRetornar.Text = "Retornar";
            this.btnRetornar.UseVisualStyleBackColor = true;
            this.btnRetornar.Click += new System.EventHandler(this.button1_Click_1);
            // 
            // LEGENDA
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(10F, 22F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(876, 523);
            this.ControlBox = false;
            this.Controls.Add(this.btnRetornar);
            this.Controls.Add(this.btnInserir);
            this.Controls.Add(this.btnFechar);
            this.Controls.Add(this.lvLegenda);
            this.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.Name = "LEGENDA";
            this.Text = "LEGENDA CLASSIFICAÇÃO";
            this.Load += new System.EventHandler(this.LEGENDA_Load);
            this.ResumeLayout(false);

        }



    }
}
