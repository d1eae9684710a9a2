/*
 * Event handlers for a form that exports data to a drive and edits setups stored on it. Choosing a
 * folder normalises the path and unlocks the setup controls. The client, farm and field delete
 * handlers share one sequence. Each builds a model factory for the checked display option from
 * auxDrive and _hostID, then loads the setup named in cbxSetup through CarregaSetup. It removes
 * the matching entries from the in-memory lists and calls Export and SalvaSetup. Finally it clears
 * and disables the dependent combo boxes and buttons.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using DotSpatial.Data;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.Models.Interfaces;
using RallaRia.VALVIDEX.Models.RCD.Rcd;
using System.IO;
using RallaRia.RepresentationSystem;
using RallaRia.VALVIDEX.ModelsImpl.RCD;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.Setup.Implementation;
using RallaRia.VALVIDEX.ModelsImpl.RCD.Setup;
using RallaRia.VALVIDEX.ModelsImpl.Factories;
using AGK_Translation_Loader;
using Newtonsoft.Json;
using System.Linq;


namespace ExportaDados
{
    public partial class frmExportar : Form
    {
        private void btnAbrir_Click(object sender, EventArgs e)
        {
            string aux = txtCaminho.Text;
            // An empty path falls back to the desktop folder.
            if (String.IsNullOrEmpty(aux))
            {
                aux = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            }
            aux += @"\";
            var fbd = new Ookii.Dialogs.WinForms.VistaFolderBrowserDialog
            {
                Description = I18n.TXT("@JD_EXP_Folder_Browse"),
                ShowNewFolderButton = true,
                UseDescriptionForTitle = true
            };
            if (fbd.ShowDialog() == DialogResult.OK)
            {
                // A trailing GS3_2630, GS2_1800 or RCD folder is cut off so the stored path is its
                // parent. For example, "E:\GS3_2630" gives LastIndexOf 2 and Substring(0, 2)
                // yields "E:". The Replace makes the suffix use the platform's separator.
                if (fbd.SelectedPath.EndsWith(@"\GS3_2630".Replace('\\', Path.DirectorySeparatorChar)))
                {
                    aux = fbd.SelectedPath.Substring(0, fbd.SelectedPath.LastIndexOf(@"\GS3_2630".Replace('\\', Path.DirectorySeparatorChar)));
                }
                else if (fbd.SelectedPath.EndsWith(@"\GS2_1800".Replace('\\', Path.DirectorySeparatorChar)))
                {
                    aux = fbd.SelectedPath.Substring(0, fbd.SelectedPath.LastIndexOf(@"\GS2_1800".Replace('\\', Path.DirectorySeparatorChar)));
                }
                else if (fbd.SelectedPath.EndsWith(@"\RCD".Replace('\\', Path.DirectorySeparatorChar)))
                {
                    aux = fbd.SelectedPath.Substring(0, fbd.SelectedPath.LastIndexOf(@"\RCD".Replace('\\', Path.DirectorySeparatorChar)));
                }
                else
                {
                    aux = fbd.SelectedPath;
                }
                // liberaDrive runs only when a previous path was set, before the text box takes
                // the new one.
                if (txtCaminho.Text != "")
                {
                    liberaDrive();
                }
                // Assigning a changed Text raises TextChanged, which enables the setup and display
                // controls below.
                txtCaminho.Text = aux;
                btnExportar.Enabled = true;
                aux += @"\";
            }
        }

        /// <summary>
        /// Controls are enabled once a path exists; clearing the text does not disable them again.
        /// </summary>
        private void txtCaminho_TextChanged(object sender, EventArgs e)
        {
            if (txtCaminho.Text != "")
            {
                cbxSetup.Enabled = true;
                btnLer.Enabled = true;
                rdbGreenStar.Enabled = true;
                rdbGS2.Enabled = true;
                rdbGS21800.Enabled = true;
                rdbSDU.Enabled = true;
            }
        }

        private void btnExcCli_Click(object sender, EventArgs e) {
            // auxDrive becomes a drive root, e.g. 'E' gives "E:\".
            string usbPath = auxDrive.ToString() + ":\\";
            RcdModelFactory rcdModelFactory = null;
            // The GreenStar test stands alone, and the GS2, SDU and GS21800 tests form one else-if
            // chain evaluated after it. If no option is checked, the factory stays null.
            if (rdbGreenStar.Checked) {
                rcdModelFactory = GS3ModelFactory.Create(usbPath, _hostID, true);
            }
            if (rdbGS2.Checked) {
                rcdModelFactory = GS2ModelFactory.Create(usbPath, _hostID, true);
            }
            else if (rdbSDU.Checked)
            {
                rcdModelFactory = CommandCenterModelFactory.Create(usbPath, _hostID, true);
            }
            else if (rdbGS21800.Checked) rcdModelFactory = GS3BModelFactory.Create(usbPath, _hostID, true, false);
            ISetupStream setupStreamAux = null;
            // cbxSetup must have a selection, or ToString is called on null.
            setupStreamAux = this.CarregaSetup(rcdModelFactory, cbxSetup.SelectedItem.ToString());
            List<IField> listaTaux = new List<IField>();
            List<IFarm> listaFaux = new List<IFarm>();
            // Clients are matched by name; break stops after the first match, so only one client
            // with that name is removed.
            for (int retira = 0; retira < setupStreamAux.Setup.Clients.Count; retira++) {
                if (setupStreamAux.Setup.Clients[retira].Name == cbxCliente.SelectedItem.ToString()) {
                    string nomeuxiliar = setupStreamAux.Setup.Clients[retira].Name;
                    // Farms belong to the client when their client's name matches, not when the
                    // object is the same.
                    foreach (IFarm item in setupStreamAux.Setup.Farms) {
                        if (item.Client.Name == nomeuxiliar) {
                            listaFaux.Add(item);
                        }
                    }
                    foreach (IField item2 in setupStreamAux.Setup.Fields) {
                        // Fields are kept when their Farm is one of the collected farms, using
                        // List.Contains equality.
                        if (listaFaux.Contains(item2.Farm)) {
                            listaTaux.Add(item2);
                        }
                    }
                    // Removal happens after collection because removing from a list while a
                    // foreach walks it throws InvalidOperationException.
                    foreach (IField item in listaTaux) {
                        setupStreamAux.Setup.Fields.Remove(item);
                    }
                    foreach (IFarm item in listaFaux) {
                        setupStreamAux.Setup.Farms.Remove(item);
                    }
                    // retira still indexes the same client, since only the Fields and Farms lists
                    // were changed above.
                    setupStreamAux.Setup.Clients.RemoveAt(retira);
                    // The setup is written with Export and then SalvaSetup, using the same factory
                    // and setup name it was loaded with.
                    setupStreamAux.Export();
                    this.SalvaSetup(rcdModelFactory, cbxSetup.SelectedItem.ToString());

                    // Selections are cleared and the farm, field and export controls disabled, so
                    // nothing from the deleted client stays selectable.
                    cbxTalhão.SelectedIndex = -1;
                    cbxFazenda.SelectedIndex = -1;
                    cbxCliente.SelectedIndex = -1;
                    cbxTalhão.Enabled = false;
                    cbxFazenda.Enabled = false;
                    btnAddTal.Enabled = false;
                    btnExcTal.Enabled = false;
                    btnAddFaz.Enabled = false;
                    btnExcFaz.Enabled = false;
                    btnExcCli.Enabled = false;
                    btnExportar.Enabled = false;
                    break;
                }
            }
        }

        private void btnExcFaz_Click(object sender, EventArgs e) {
            string usbPath = auxDrive.ToString() + ":\\";
            RcdModelFactory rcdModelFactory = null;
            if (rdbGreenStar.Checked) {
                rcdModelFactory = GS3ModelFactory.Create(usbPath, _hostID, true);
            }
            if (rdbGS2.Checked) {
                rcdModelFactory = GS2ModelFactory.Create(usbPath, _hostID, true);
            }
            else if (rdbSDU.Checked)
            {
                rcdModelFactory = CommandCenterModelFactory.Create(usbPath, _hostID, true);
            }
            else if (rdbGS21800.Checked) rcdModelFactory = GS3BModelFactory.Create(usbPath, _hostID, true, false);
            ISetupStream setupStreamAux = null;
            setupStreamAux = this.CarregaSetup(rcdModelFactory, cbxSetup.SelectedItem.ToString());
            List<IField> listaTaux = new List<IField>();
            // The first farm whose name equals the selected one is deleted.
            for (int retira = 0; retira < setupStreamAux.Setup.Farms.Count; retira++) {
                if (setupStreamAux.Setup.Farms[retira].Name == cbxFazenda.SelectedItem.ToString()) {
                    string nomeuxiliar = setupStreamAux.Setup.Farms[retira].Name;
                    foreach (IField item in setupStreamAux.Setup.Fields) {
                        // Fields are matched by farm name. Fields of any farm sharing that name
                        // are removed, even though only one farm entry goes.
                        if (item.Farm.Name == nomeuxiliar) {
                            listaTaux.Add(item);
                        }
                    }
                    // Fields are removed only after the foreach over the same list has finished.
                    foreach (IField item in listaTaux) {
                        setupStreamAux.Setup.Fields.Remove(item);
                    }
                    // retira still points at the farm, since only Fields was modified.
                    setupStreamAux.Setup.Farms.RemoveAt(retira);
                    setupStreamAux.Export();
                    this.SalvaSetup(rcdModelFactory, cbxSetup.SelectedItem.ToString());

                    // The field and farm selections are cleared, and field editing and export are
                    // disabled until a new choice is made.
                    cbxTalhão.SelectedIndex = -1;
                    cbxFazenda.SelectedIndex = -1;
                    cbxTalhão.Enabled = false;
                    btnAddTal.Enabled = false;
                    btnExcTal.Enabled = false;
                    btnExcFaz.Enabled = false;
                    btnExportar.Enabled = false;
                    break;
                }
            }
        }

        private void btnExcTal_Click(object sender, EventArgs e)
        {
            string usbPath = auxDrive.ToString() + ":\\";
            RcdModelFactory rcdModelFactory = null;
            if (rdbGreenStar.Checked) {
                rcdModelFactory = GS3ModelFactory.Create(usbPath, _hostID, true);
            }
            if (rdbGS2.Checked) {
                rcdModelFactory = GS2ModelFactory.Create(usbPath, _hostID, true);
            }
            else if (rdbSDU.Checked)
            {
                rcdModelFactory = CommandCenterModelFactory.Create(usbPath, _hostID, true);
            }
            else if (rdbGS21800.Checked) rcdModelFactory = GS3BModelFactory.Create(usbPath, _hostID, true, false);
            ISetupStream setupStreamAux = null;

            setupStreamAux = this.CarregaSetup(rcdModelFactory, cbxSetup.SelectedItem.ToString());
            // Only the first field with the selected name is removed; break leaves the loop after
            // saving.
            for (int retira = 0; retira < setupStreamAux.Setup.Fields.Count; retira++)
            {
                if (setupStreamAux.Setup.Fields[retira].Name == cbxTalhão.SelectedItem.ToString())
                {
                    setupStreamAux.Setup.Fields.RemoveAt(retira);
                    setupStreamAux.Export();
                    this.SalvaSetup(rcdModelFactory, cbxSetup.SelectedItem.ToString());

                    // Clearing the field selection and disabling delete and export keeps the
                    // removed field from being acted on again.
                    cbxTalhão.SelectedIndex = -1;
                    btnExcTal.Enabled = false;
                    btnExportar.Enabled = false;
                    break;
                }
            }

        }

        private void txtPerfil_KeyUp(object sender, KeyEventArgs e) {
            // Leading whitespace is stripped after every key release; trailing spaces are kept.
            txtPerfil.Text = txtPerfil.Text.TrimStart();
        }

        private void btnCurvas_Click(object sender, EventArgs e) {
            // The curve name dialog is modal, so the handler returns only after it closes.
            NomeCurvas curvas = new NomeCurvas();
            curvas.ShowDialog();
        }

        protected override void Dispose(bool disposing)
        {
            // Managed components are released only when called from Dispose(), not from a
            // finalizer; the base call always runs.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
