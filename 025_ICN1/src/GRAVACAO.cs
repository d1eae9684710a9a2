/*
 * A form that writes the fields of the JSON file named by Program.jsonFile to a card in the folder
 * the user types or picks. The write button calls Grava, which passes the folder and the file to
 * ExportCN1. Grava then shows the outcome in the status label and records it in retorno.txt for
 * the calling program. The close button ends the application.
 */
using System;
using System.IO;
using System.Windows.Forms;
using AGK_Translation_Loader;
using Teltano.CNH;

namespace ICN1
{
    /// <summary>
    /// Writes the fields of the JSON file given on the command line (/W) to a CNH Voyager 2 card in the
    /// chosen folder, through Teltano.CNH.CNH_EXPORT.ExportCN1.
    /// </summary>
    public class GRAVACAO : Form
    {
        private string secret = "LICENSE_SECRET";
        private TextBox txtPasta = new TextBox { Left = 12, Top = 32, Width = 360 };
        private Button btnPasta = new Button { Left = 380, Top = 30, Width = 90, Text = "..." };
        private Button btnGravar = new Button { Left = 280, Top = 70, Width = 90 };
        private Button btnClose = new Button { Left = 380, Top = 70, Width = 90 };
        private Label lbPasta = new Label { Left = 12, Top = 10, Width = 460 };
        private Label lbStatus = new Label { Left = 12, Top = 110, Width = 460 };

        public GRAVACAO()
        {
            Text = I18n.TXT("@CNH_Gravacao_Titulo") + " " + Program.APP;
            lbPasta.Text = I18n.TXT("@CNH_Gravacao_lbPasta");
            btnGravar.Text = I18n.TXT("@CNH_Gravacao_btnGravar");
            btnClose.Text = I18n.TXT("@CNH_Gravacao_btnClose");
            ClientSize = new System.Drawing.Size(484, 140);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;
            Controls.AddRange(new Control[] { lbPasta, txtPasta, btnPasta, btnGravar, btnClose, lbStatus });
            btnPasta.Click += (s, e) =>
            {
                using (var dlg = new FolderBrowserDialog())
                    if (dlg.ShowDialog() == DialogResult.OK)
                        txtPasta.Text = dlg.SelectedPath;
            };
            btnGravar.Click += (s, e) => Grava();
            // Utils.Exit ends the whole application, not only this form.
            btnClose.Click += (s, e) => Utils.Exit();
        }

        /// <summary>Writes the card; retorno.txt in the data folder gets "1" when it was written, "0" when not.</summary>
        internal bool Grava()
        {
            // The form stays open after writing, so the status label remains visible and the user
            // can write again.
            bool ok = CNH_EXPORT.ExportCN1(secret, txtPasta.Text, true, 15, Program.jsonFile);
            lbStatus.Text = ok ? I18n.TXT("@CNH_Gravacao_OK") : I18n.TXT("@CNH_Gravacao_Erro");
            // Passing false opens the file for overwriting, so retorno.txt holds only the outcome
            // of the latest write.
            using (var sw = new StreamWriter(Utils._DadosPath + "\\retorno.txt", false))
                sw.Write(ok ? "1" : "0");
            return ok;
        }
    }
}
