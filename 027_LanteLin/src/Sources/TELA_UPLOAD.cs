/*
 * Builds the upload dialog in code, then drives it through two async handlers. On Load it calls
 * Program.Start, fetches the companies off the UI thread and binds them. A click builds an
 * ImportIsoXmlModel from the selected company and the file at Program.isoxmlFile, sends it through
 * Program._apiClient and shows the answer. The Upload button is enabled only once a non-empty
 * company list is bound, so a click always finds a client and a selected company.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Threading.Tasks;
using System.Windows.Forms;
using LanteLin.Models;

namespace LanteLin.Sources
{
    /// <summary>
    /// Upload window: signs in (Program.Start), lists the user's companies and sends Program.isoxmlFile
    /// (the TASKDATA.XML just exported) to the chosen one; the service's answer is shown.
    /// </summary>
    public class TELA_UPLOAD : Form
    {
        private Label lblStatus;
        private ComboBox cmbCompany;
        private Button btnUpload;
        /// <summary>
        /// Last answer from the service; null until a click completes its send, and replaced by
        /// each later send.
        /// </summary>
        internal IsoXmlImportResult result;

        public TELA_UPLOAD()
        {
            Text = Program._app + " - ISOXML Upload";
            StartPosition = FormStartPosition.CenterScreen;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            ClientSize = new Size(420, 120);
            lblStatus = new Label { Name = "lblStatus", Location = new Point(12, 12), Size = new Size(396, 20), Text = "..." };
            cmbCompany = new ComboBox { Name = "cmbCompany", Location = new Point(12, 40), Size = new Size(396, 24), DropDownStyle = ComboBoxStyle.DropDownList, Enabled = false };
            btnUpload = new Button { Name = "btnUpload", Location = new Point(308, 80), Size = new Size(100, 28), Text = "Upload", Enabled = false };
            btnUpload.Click += btnUpload_Click;
            Controls.AddRange(new Control[] { lblStatus, cmbCompany, btnUpload });
            Load += TELA_UPLOAD_Load;
        }

        private async void TELA_UPLOAD_Load(object sender, EventArgs e)
        {
            try
            {
                await Program.Start();
                // A null client after Start means no sign-in succeeded; the combo and button stay
                // disabled, so no upload can be started.
                if (Program._apiClient == null)
                {
                    lblStatus.Text = "Not signed in.";
                    return;
                }
                Program._autenticado = true;
                // Runs the call on a pool thread; the await resumes on the UI thread, so the
                // control updates below run there.
                List<CompanyModel> companies = await Task.Run(() => Program._apiClient.GetCompanies());
                cmbCompany.DisplayMember = "Name";
                cmbCompany.DataSource = companies;
                // With a DropDownList and a non-empty source the first company is selected, so the
                // cast in btnUpload_Click gets a CompanyModel.
                cmbCompany.Enabled = btnUpload.Enabled = companies.Count > 0;
                lblStatus.Text = Path.GetFileName(Program.isoxmlFile);
            }
            catch (Exception ex)
            {
                // A failure in Start or GetCompanies leaves both controls disabled.
                lblStatus.Text = ex.Message;
            }
        }

        private async void btnUpload_Click(object sender, EventArgs e)
        {
            // Disabled during the send so a second click cannot start a parallel import;
            // re-enabled after both success and caught failure.
            btnUpload.Enabled = false;
            try
            {
                ImportIsoXmlModel model = new ImportIsoXmlModel
                {
                    CompanyId = ((CompanyModel)cmbCompany.SelectedItem).CompanyId,
                    PartnerId = Program._partnerID,
                    Xml = File.ReadAllText(Program.isoxmlFile),
                };
                result = await Task.Run(() => Program._apiClient.ImportISOXML(model));
                // A rejected import shows the enum name followed by the message text.
                lblStatus.Text = result.Success ? "OK" : result.ErrorReason + " " + result.ErrorMessage;
            }
            catch (Exception ex)
            {
                lblStatus.Text = ex.Message;
            }
            btnUpload.Enabled = true;
        }
    }
}
