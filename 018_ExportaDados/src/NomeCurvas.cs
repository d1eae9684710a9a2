/*
 * Lists the exported shapefiles named by each code line of JDEXP.txt in a grid, lets the user type
 * a new curve name and/or a new gleba number per row, and renames the matching files on disk. The
 * constructor translates the captions and then calls ListaCurvas, which adds one row per shapefile
 * and sizes _libera to that row count. While cells are formatted, dataGridView_CellFormatting
 * checks the two edit columns and sets the row's flags. btnOK_Click refuses to rename while any
 * flag is false; otherwise it rebuilds each row's old and new base names with the shared separator
 * and moves every file that starts with the old base.
 */
using AGK_Translation_Loader;
using System;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace ExportaDados
{
    public partial class NomeCurvas : Form
    {
        /// <summary>
        /// Scratch result of the latest directory search, reused by ListaCurvas and btnOK_Click;
        /// only the last search's paths are kept.
        /// </summary>
        string[] _files;

        /// <summary>
        /// Row flags, one row per listed file: column 0 holds the new curve name check and column 1
        /// holds the new gleba check. Every flag starts true and is updated when the grid formats
        /// that cell.
        /// </summary>
        bool[,] _libera;

        /// <summary>
        /// Copied from frmExportar when the form is built; splitting file names and building new
        /// ones both rely on it matching the separator in the exported names.
        /// </summary>
        char _separador = frmExportar._separador;

        static string _pathExport = Program._pathExport;

        public NomeCurvas()
        {

            InitializeComponent();

            Text = I18n.TXT("@JD_EXP_btnCurvas");
            btnRenomear.Text = I18n.TXT("@JD_EXP_btnRenomear");
            btnCancel.Text = I18n.TXT("@JD_EXP_btnCancelar");
            dataGridView.Columns[0].HeaderText = I18n.TXT("@JD_EXP_CLIENTE").ToUpper();
            dataGridView.Columns[1].HeaderText = I18n.TXT("@JD_EXP_FAZENDA").ToUpper();
            dataGridView.Columns[2].HeaderText = I18n.TXT("@JD_EXP_TALHAO").ToUpper();
            dataGridView.Columns[3].HeaderText = I18n.TXT("@JD_EXP_CURVA").ToUpper();
            dataGridView.Columns[4].HeaderText = I18n.TXT("@JD_EXP_GLEBA").ToUpper();
            dataGridView.Columns[5].HeaderText = I18n.TXT("@JD_EXP_CURVA_NOVA");
            dataGridView.Columns[6].HeaderText = I18n.TXT("@JD_EXP_GLEBA_NOVA");

            ListaCurvas();
        }

        private void ListaCurvas()
        {
            // Each line is a code prefix for one set of exported files, read with the system
            // default encoding.
            var arquivos = File.ReadAllLines(_pathExport + "\\JDEXP.txt", Encoding.Default);
            var count = 0;
            string cliente, fazenda, talhao, glebaCurva;

            for (var f = 0; f < arquivos.Length; f++)
            {
                var arquivo = arquivos[f];
                cliente = string.Empty;
                fazenda = string.Empty;
                talhao = string.Empty;
                glebaCurva = string.Empty;
                // The loop stops at the first line LeCodigo rejects, so later lines are not
                // listed, while rows already added stay in the grid.
                if (!frmExportar.LeCodigo(arquivo, out cliente, out fazenda, out talhao))
                {
                    break;
                }
                // Only the .shp member of each set is matched, giving one row per shapefile; its
                // sibling files are found by prefix when renaming.
                _files = Directory.GetFiles(_pathExport, arquivo + "#*ADA.shp", SearchOption.TopDirectoryOnly);
                if (_files.Length > 0)
                {
                    foreach (var arq in _files)
                    {
                        count = count + 1;
                        // The fourth separator field of the path is the gleba slot; "00" marks a
                        // curve row and is shown as an empty gleba cell. For example, a name made
                        // of fields A, B, C, 03, ADA gives "03", a gleba row.
                        glebaCurva = arq.Split(_separador)[3];
                        string tipoCodigo = string.Empty;
                        if (glebaCurva == "00")
                        {
                            tipoCodigo = I18n.TXT("@JD_EXP_CURVA");
                            glebaCurva = "";
                        }
                        else
                        {
                           tipoCodigo = I18n.TXT("@JD_EXP_GLEBA");
                        }
                        dataGridView.Rows.Add(cliente, fazenda, talhao, tipoCodigo, glebaCurva);
                    }
                }
            }
            if (count > 0) {
                // One pair of flags per added row, so row indexes line up with the grid; with no
                // files the array stays null and renaming has nothing to block.
                _libera = new bool[count, 2];
                for (var i = 0; i < count; i++)
                {
                    _libera[i, 0] = true;
                    _libera[i, 1] = true;
                }

            }
        }

        /// <summary>
        /// Returns true for a null array or when every element is true, and false at the first
        /// false one; bounds are read from the array, so any lower bound works.
        /// </summary>
        public bool FindInDimensions(bool[,] target)
        {
            bool findTarget = true;
            if (target == null)
            {
                return findTarget;
            }
            int lbx = target.GetLowerBound(0);
            int ubx = target.GetUpperBound(0);
            int lby = target.GetLowerBound(1);
            int uby = target.GetUpperBound(1);
            for (int b1 = lbx; b1 <= ubx; b1++)
            {
                for (int b2 = lby; b2 <= uby; b2++)
                {
                    if (!target[b1, b2])
                    {
                        return false;
                    }
                }
            }

            return findTarget;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Closes the application's currently active form without renaming anything.
            ActiveForm.Close();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // One invalid cell anywhere blocks the whole rename, so no file is moved.
            if (!FindInDimensions(_libera))
            {
                MessageBox.Show(I18n.TXT("@JD_EXP_Erro_Renomear"));
                return;
            }

            var addChar = _separador.ToString();

            for (var l = 0; l < dataGridView.Rows.Count; l++)
            {
                var linha = dataGridView.Rows[l];
                var cliente = linha.Cells[0].Value.ToString();
                var fazenda = linha.Cells[1].Value.ToString();
                var talhao = linha.Cells[2].Value.ToString();
                var tipoCodigo = linha.Cells[3].Value.ToString();
                var zonaCurva = linha.Cells[4].Value.ToString();
                // The edit columns hold null until the user types in them.
                var novaCurva = linha.Cells[5].Value?.ToString() ?? "";
                var novaGleba = linha.Cells[6].Value?.ToString() ?? "";

                // Rows with both edit cells empty are skipped.
                if (!(string.IsNullOrEmpty(novaCurva) & string.IsNullOrEmpty(novaGleba)))
                {
                    if (novaGleba.Length > 0)
                    {
                        // Pads to two digits, e.g. "7" becomes "07", so the new name matches the
                        // "00"-style slot.
                        novaGleba = string.Format("{0:00}", int.Parse(novaGleba));
                    }

                    // If only a new curve name is given on a curve row, the file keeps "00" in the
                    // gleba slot; a gleba row keeps its gleba.
                    if (novaCurva.Length > 0 & novaGleba == "" & zonaCurva == "")
                    {
                        novaGleba = "00";
                    }
                    // Curve rows show an empty gleba, but their files carry "00", so the old name
                    // needs it back.
                    if (string.IsNullOrEmpty(zonaCurva))
                    {
                        zonaCurva = "00";
                    }
                    // With fields A, B, C and separator s, nomeAntigo is "AsBsCs" and
                    // nomeComplemento is "AsBsCs00sADA" for a curve row.
                    var nomeAntigo = cliente + addChar + fazenda + addChar + talhao + addChar;
                    var nomeComplemento = nomeAntigo + zonaCurva + addChar + "ADA";
                    // The gleba slot takes the new gleba or keeps the old one; the last slot takes
                    // the new curve name in place of "ADA". A curve row with new curve "X" becomes
                    // "AsBsCs00sX"; gleba 03 with new gleba "7" becomes "AsBsCs07sADA".
                    var novoNome = nomeAntigo;
                    if (string.IsNullOrEmpty(novaGleba))
                    {
                        novoNome = novoNome + zonaCurva + addChar;
                    }
                    else
                    {
                        novoNome = novoNome + novaGleba + addChar;
                    }
                    if (string.IsNullOrEmpty(novaCurva))
                    {
                        novoNome = novoNome + "ADA";
                    }
                    else
                    {
                        novoNome = novoNome + novaCurva;
                    }
                    // The trailing wildcard picks up every file of the set sharing the old base,
                    // whatever its extension.
                    _files = Directory.GetFiles(_pathExport, nomeComplemento + "*", SearchOption.TopDirectoryOnly);
                    foreach (var arq in _files)
                    {
                        var fInfo = new FileInfo(arq);
                        var extensao = fInfo.Extension;
                        var destAntigo = fInfo.DirectoryName + "\\" + novoNome + extensao;
                        // Each file keeps its own extension; File.Move throws if the target
                        // already exists, leaving files moved so far renamed.
                        File.Move(arq, destAntigo);
                    }
                }
            }
            ActiveForm.Close();

        }

        private void dataGridView_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (_libera == null) return; // Mono formats cells while ListaCurvas adds rows, before the flags exist
            if (e.ColumnIndex == 5) //NovaCurva
            {
                if (e.Value == null | e.Value == (object)"")
                {
                    _libera[e.RowIndex, 0] = true;
                    return;
                }
                var nom_curva = e.Value.ToString();

                // Any character the platform forbids in file names turns the cell red and blocks
                // renaming for this row.
                if (nom_curva.Any(c => Path.GetInvalidFileNameChars().Contains(c)))
                {
                    e.CellStyle.BackColor = Color.Red;
                    e.CellStyle.SelectionBackColor = Color.DarkRed;
                    _libera[e.RowIndex, 0] = false;
                }
                else
                {
                    _libera[e.RowIndex, 0] = true;
                }

            }
            if (e.ColumnIndex == 6) //NovaGleba
            {
                if (e.Value == null | e.Value == (object)"")
                {
                    _libera[e.RowIndex, 1] = true;
                    return;
                }
                int new_gleba;
                // Non-numeric text turns the cell red and blocks renaming for this row.
                if (!int.TryParse(e.Value.ToString(), out new_gleba))
                {
                    if (e.Value.ToString() != "")
                    {
                        e.CellStyle.BackColor = Color.Red;
                        e.CellStyle.SelectionBackColor = Color.DarkRed;
                        _libera[e.RowIndex, 1] = false;
                        return;
                    }
                }
                else
                {
                    // Only the displayed text is padded, e.g. 5 shows as "05"; the stored value is
                    // padded again in btnOK_Click.
                    e.Value = string.Format("{0:00}",new_gleba);
                    _libera[e.RowIndex, 1] = true;
                }

            }
        }
    }
}
