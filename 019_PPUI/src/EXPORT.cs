/*
 * Exports the fields of a JSON list to an output folder through a PP_EXPORT exporter, from a small
 * form with a path box and two buttons. The exporter is built in the constructor from the starting
 * path and rebuilt whenever the path text changes, so Exporta always uses the folder shown in the
 * box. Exporta reads the list fresh from Program.jsonFile on each call, and the export button
 * reports the result and then closes the form.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using AGK_Translation_Loader;
using Newtonsoft.Json;
using Teltano.FieldData;

namespace PP_UI
{
    /// <summary>
    /// /W: the fields of Program.jsonFile (a JSON list of fields) are exported one by one with
    /// PP_EXPORT into the chosen folder (Program.outputDest when given).
    /// </summary>
    public class EXPORT : Form
    {
        internal string _pathPlugins = @"C:\Teltano\AgroCAD\ADAPT\Plugins";
        string secret = "YOUR_SECRET_HERE";
        internal TextBox txtCaminho = new TextBox { Left = 12, Top = 12, Width = 300 };
        Button btnFolder = new Button { Left = 318, Top = 10, Width = 30, Text = "..." };
        internal Button btnExportar = new Button { Left = 12, Top = 44, Width = 160 };
        Button btnSair = new Button { Left = 188, Top = 44, Width = 160 };
        /// <summary>One exporter per output folder; its licence check runs when it is made.</summary>
        PP_EXPORT _pp;

        public EXPORT()
        {
            Text = Program.APPNAME;
            ClientSize = new System.Drawing.Size(360, 80);
            btnExportar.Text = I18n.TXT("@JD_EXP_btnExportar");
            btnSair.Text = I18n.TXT("@JD_EXP_btnSair");
            txtCaminho.Text = Program.outputDest;
            _pp = new PP_EXPORT(secret, _pathPlugins, txtCaminho.Text, Program.produto);
            // The export button starts enabled only when a destination was given at start; the
            // TextChanged handler keeps it in step afterwards.
            btnExportar.Enabled = !string.IsNullOrEmpty(txtCaminho.Text);
            btnFolder.Click += btnFolder_Click;
            txtCaminho.TextChanged += (s, e) =>
            {
                btnExportar.Enabled = txtCaminho.Text.Length > 0;
                // A new exporter is made on every text change, so typing a path one character at a
                // time makes one exporter per keystroke.
                _pp = new PP_EXPORT(secret, _pathPlugins, txtCaminho.Text, Program.produto);
            };
            btnExportar.Click += btnExportar_Click;
            btnSair.Click += (s, e) => Close();
            Controls.AddRange(new Control[] { txtCaminho, btnFolder, btnExportar, btnSair });
        }

        private void btnFolder_Click(object sender, EventArgs e)
        {
            using (var fbd = new FolderBrowserDialog { ShowNewFolderButton = true })
            {
                if (fbd.ShowDialog() == DialogResult.OK)
                {
                    txtCaminho.Text = fbd.SelectedPath;
                }
            }
        }

        /// <summary>Exports every field; true when all of them went out.</summary>
        internal bool Exporta(out Exception exception)
        {
            var fields = JsonConvert.DeserializeObject<List<Field>>(File.ReadAllText(Program.jsonFile));
            // An empty list counts as failure, so the result is true only when there was at least
            // one field and each export returned true.
            bool ok = fields.Count > 0;
            foreach (Field field in fields)
            {
                // The &= operator still calls ExportPP2020 for every field after a failure, so the
                // remaining fields are still attempted.
                ok &= _pp.ExportPP2020(field);
            }
            // Only the exception the exporter holds after the last field is passed out.
            exception = _pp._exception;
            return ok;
        }

        private void btnExportar_Click(object sender, EventArgs e)
        {
            Exception exp;
            if (Exporta(out exp))
            {
                MessageBox.Show(I18n.TXT("@JD_EXP_EXPORTACAO_OK"), Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            else
            {
                MessageBox.Show(I18n.TXT("@JD_EXP_Erro_EXPORT") + "\n\n" + exp?.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            Close();
        }
    }
}
