/*
 * Fills the import form's "available" list from a card folder and keeps the form's controls in
 * step with the chosen import mode, profile and elevation options. CarregaPerfil runs on a
 * BackgroundWorker: it builds a card model from the path in txtCaminho, picks stream aliases of
 * the kind the checked mode radio button asks for, and pushes them into lsbDisponiveis. Every
 * control change from that worker goes through Invoke. The UI handlers share the same mode radio
 * buttons: changing mode clears the profile selection, and closing the profile drop-down enables
 * the options that mode allows. Most import options stay disabled until a profile is picked.
 */
using System;
using System.IO;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using AGK_Translation_Loader;
using System.Collections.Generic;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.Enums;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.VALVIDEX.ModelsImpl.Factories;
using RallaRia.VALVIDEX.Models.RCD.Prescription;
using RallaRia.VALVIDEX.Models.RCD.Configuration;
using RallaRia.VALVIDEX.Models.ImplementGuidance;



namespace ImportaDados
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Runs on the worker thread and returns early with e.Cancel set whenever
        /// CancellationPending is seen, both before any work and before each stream. Any exception
        /// not caught per stream, such as a failing factory or a null profile selection, lands in
        /// the outer catch. Only one mode branch runs; if no mode button is checked, both lists are
        /// cleared and the status stays on the waiting text.
        /// </summary>
        private void CarregaPerfil(System.ComponentModel.BackgroundWorker worker, System.ComponentModel.DoWorkEventArgs e)
        {
            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return;
            }

            // Invoke blocks until the UI thread has run the delegate, so both lists are empty
            // before any alias is added below.
            lblStatus.Invoke(new Action(() => lblStatus.Text = I18n.TXT("@JD_IMP_AGUARDE") + "..."));
            lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Items.Clear()));
            lsbPexportar.Invoke(new Action(() => lsbPexportar.Items.Clear()));

            try
            {
                // The status colour is set to red here and not changed anywhere else in this
                // method; only the status text is cleared when loading ends.
                lblStatus.Invoke(new Action(() => lblStatus.ForeColor = Color.Red));
                // Filled inside an Invoke delegate below. Because Invoke is synchronous, the value
                // is already set when SelectProfile reads it on the next line.
                var perfil = "";

                if (rdbGuidance.Checked == true)
                {
                    // In guidance mode every geometry, reference and import option is enabled once
                    // loading starts.
                    rdbPonto.Invoke(new Action(() =>
                    {
                    rdbPonto.Enabled = true;
                    rdbLinha.Enabled = true;
                    rdbPoligono.Enabled = true;
                    rdbGS.Enabled = true;
                    rdbTrator.Enabled = true;
                    rdbImp.Enabled = true;
                    rdbCompleto.Enabled = true;
                    rdbZ.Enabled = true;
                    btnImport.Enabled = true;
                    ckbElev.Enabled = true;
                    }));

                    var caminho = txtCaminho.Text;

                    // Declared dynamic so the result of either factory fits in one variable, and
                    // SelectProfile and CreateCardModel are bound at run time.
                    dynamic profileFactory = null;

                    // Only the GS3 path selects a profile. With the GS2 factory the combo box is
                    // not read.
                    if (rdbGS3.Checked == true)
                    {
                        profileFactory = GS3ModelFactory.Create(caminho, _hostID, false);

                        // If nothing is selected, SelectedItem is null and ToString throws. The
                        // outer catch then finds SelectedIndex at -1 and clears the status without
                        // showing a message.
                        cbxPerfil.Invoke(new Action(() => perfil = cbxPerfil.SelectedItem.ToString()));
                        profileFactory.SelectProfile(perfil);
                    }
                    else
                    {
                        profileFactory = GS2ModelFactory.Create(caminho, _hostID, false);
                    }

                    RcdCardModel cardModel = profileFactory.CreateCardModel();

                    // GetStreams is called again on every pass and inside the delegate. Since
                    // Invoke runs synchronously, the lambda still reads the current value of i.
                    for (var i = 0; i < cardModel.GetStreams(TargetStreamType.FieldBoundary).Count; i++)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // A stream whose alias fails to read or add is skipped silently, and the
                        // loop continues with the next stream.
                        try
                        {
                            // The duplicate check compares the full alias, so an alias already
                            // listed is not added twice.
                            if (!lsbDisponiveis.Items.Contains(cardModel.GetStreams(TargetStreamType.FieldBoundary)[i].Alias))
                            {
                                lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Items.Add(cardModel.GetStreams(TargetStreamType.FieldBoundary)[i].Alias)));
                            }
                        }
                        catch { }
                    }

                    // Turning Sorted on once all items are added sorts the whole list
                    // alphabetically and keeps it sorted for any later additions.
                    lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Sorted = true));
                    lblStatus.Invoke(new Action(() => lblStatus.Text = ""));
                }
                else if (rdbSWM.Checked == true)
                {
                    // Only the import button and the elevation box are enabled in spray-zone mode;
                    // the geometry options keep the state set when the profile drop-down closed.
                    btnImport.Invoke(new Action(() => btnImport.Enabled = true));
                    ckbElev.Invoke(new Action(() => ckbElev.Enabled = true));

                    var caminho = txtCaminho.Text;

                    dynamic profileFactory = null;

                    if (rdbGS3.Checked == true)
                    {
                        profileFactory = GS3ModelFactory.Create(caminho, _hostID, false);

                        cbxPerfil.Invoke(new Action(() => perfil = cbxPerfil.SelectedItem.ToString()));
                        profileFactory.SelectProfile(perfil);
                    }
                    else
                    {
                        profileFactory = GS2ModelFactory.Create(caminho, _hostID, false);
                    }

                    RcdCardModel cardModel = profileFactory.CreateCardModel();

                    for (var i = 0; i < cardModel.GetStreams(TargetStreamType.SprayZoneMap).Count; i++)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        try
                        {
                            if (!lsbDisponiveis.Items.Contains(cardModel.GetStreams(TargetStreamType.SprayZoneMap)[i].Alias))
                            {
                                // Keeps the alias from its first "/" onward, slash included:
                                // "Zone/Map1" becomes "/Map1". An alias with no "/" gives IndexOf
                                // -1, Substring throws, and the catch skips that stream.
                                lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Items.Add(cardModel.GetStreams(TargetStreamType.SprayZoneMap)[i].Alias.Substring(cardModel.GetStreams(TargetStreamType.SprayZoneMap)[i].Alias.IndexOf("/")))));
                            }
                        }
                        catch { }
                    }

                    lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Sorted = true));
                    lblStatus.Invoke(new Action(() => lblStatus.Text = ""));
                }
                else if (rdbCTL.Checked == true)
                {
                    // Point output does not apply to control-track data, so only line output is
                    // offered and it is preselected.
                    rdbPonto.Invoke(new Action(() => rdbPonto.Enabled = false));
                    rdbLinha.Invoke(new Action(() => { rdbLinha.Enabled = true; rdbLinha.Checked = true; }));

                    // This mode always uses the GS3 factory and always needs a profile selected in
                    // cbxPerfil.
                    var manager = RallaRia.VALVIDEX.ModelsImpl.Factories.GS3ModelFactory.Create(txtCaminho.Text, _hostID, false);

                    cbxPerfil.Invoke(new Action(() => perfil = cbxPerfil.SelectedItem.ToString()));
                    manager.SelectProfile(perfil);

                    RcdCardModel card = manager.CreateCardModel();

                    for (var i = 0; i < card.GetStreams(TargetStreamType.ControlTrackFlags).Count; i++)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        try
                        {
                            // The stream must be imported before its CurvedTrackLines can be
                            // counted. A stream with none is skipped and is not listed.
                            IFieldImportExportStream stream = card.FieldImportExportStreams[i];

                            stream.Import();

                            if (stream.CurvedTrackLines.Count == 0)
                            {
                                continue;
                            }

                            if (!lsbDisponiveis.Items.Contains(card.GetStreams(TargetStreamType.ControlTrackFlags)[i].Alias))
                            {
                                // Drops everything from the last "/" onward:
                                // "Client/Farm/Field/Tracks" becomes "Client/Farm/Field". An alias
                                // without "/" makes LastIndexOf -1, Substring(0, -1) throws, and
                                // the catch skips it.
                                lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Items.Add(card.GetStreams(TargetStreamType.ControlTrackFlags)[i].Alias.Substring(0, card.GetStreams(TargetStreamType.ControlTrackFlags)[i].Alias.LastIndexOf("/")))));
                            }
                        }
                        catch { }
                    }

                    lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Sorted = true));
                    lblStatus.Invoke(new Action(() => lblStatus.Text = ""));
                }
                else if (rdbABLine.Checked == true)
                {
                    rdbPonto.Invoke(new Action(() => rdbPonto.Enabled = false));
                    rdbLinha.Invoke(new Action(() => { rdbLinha.Enabled = true; rdbLinha.Checked = true; }));

                    var manager = RallaRia.VALVIDEX.ModelsImpl.Factories.GS3ModelFactory.Create(txtCaminho.Text, _hostID, false);

                    cbxPerfil.Invoke(new Action(() => perfil = cbxPerfil.SelectedItem.ToString()));
                    manager.SelectProfile(perfil);

                    RcdCardModel card = manager.CreateCardModel();

                    for (var i = 0; i < card.GetStreams(TargetStreamType.ControlTrackFlags).Count; i++)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // The stream is taken outside the try block, so a failure to fetch it here
                        // is not caught per stream and ends the whole load through the outer
                        // catch.
                        IFieldImportExportStream stream = card.FieldImportExportStreams[i];

                        try
                        {
                            stream.Import();

                            if (stream.ABLines.Count == 0)
                            {
                                continue;
                            }

                            if (!lsbDisponiveis.Items.Contains(stream.Alias))
                            {
                                // Each AB line gets its own list entry, built as the alias up to
                                // its last "/" plus " - " and the line name. For example, alias
                                // "C/F/Field/x" and line "L1" give "C/F/Field - L1".
                                lsbDisponiveis.Invoke(new Action(() =>
                                {
                                    foreach (var linha in stream.ABLines)
                                    {
                                        lsbDisponiveis.Items.Add(stream.Alias.Substring(0, stream.Alias.LastIndexOf("/")) + " - " + linha.Name);
                                    }
                                }));
                            }
                        }
                        catch { }
                    }

                    lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Sorted = true));
                    lblStatus.Invoke(new Action(() => lblStatus.Text = ""));
                }
                else if (rdbABCurve.Checked == true)
                {
                    rdbPonto.Invoke(new Action(() => rdbPonto.Enabled = false));
                    rdbLinha.Invoke(new Action(() => { rdbLinha.Enabled = true; rdbLinha.Checked = true; }));

                    var manager = RallaRia.VALVIDEX.ModelsImpl.Factories.GS3ModelFactory.Create(txtCaminho.Text, _hostID, false);

                    cbxPerfil.Invoke(new Action(() => perfil = cbxPerfil.SelectedItem.ToString()));
                    manager.SelectProfile(perfil);

                    RcdCardModel card = manager.CreateCardModel();

                    // Same pattern as AB lines, but it counts ABCurve streams, reads
                    // FieldABCurveStreams and lists each curve by name.
                    for (var i = 0; i < card.GetStreams(TargetStreamType.ABCurve).Count; i++)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        IFieldABCurveStream stream = card.FieldABCurveStreams[i];

                        try
                        {
                            stream.Import();

                            if (stream.ABCurves.Count == 0)
                            {
                                continue;
                            }

                            if (!lsbDisponiveis.Items.Contains(stream.Alias))
                            {
                                lsbDisponiveis.Invoke(new Action(() =>
                                {
                                    foreach (var linha in stream.ABCurves)
                                    {
                                        lsbDisponiveis.Items.Add(stream.Alias.Substring(0, stream.Alias.LastIndexOf("/")) + " - " + linha.Name);
                                    }
                                }));
                            }
                        }
                        catch { }
                    }

                    lsbDisponiveis.Invoke(new Action(() => lsbDisponiveis.Sorted = true));
                    lblStatus.Invoke(new Action(() => lblStatus.Text = ""));
                }
            }
            catch (Exception)
            {
                // The error message only appears when a profile was actually selected. With no
                // selection the failure is treated as expected and only the status text is
                // cleared.
                var perfilAtivo = -1;
                cbxPerfil.Invoke(new Action(() => perfilAtivo = cbxPerfil.SelectedIndex));

                if (perfilAtivo > -1)
                {
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_12"));
                }

                lblStatus.Invoke(new Action(() => lblStatus.Text = ""));
            }
        }

        /// <summary>
        /// Rebuilds the profile choices every time the drop-down opens, listing one entry per
        /// subdirectory of the card path. Directory.GetDirectories throws on an empty, missing or
        /// invalid path, and the catch reports it.
        /// </summary>
        private void cbxPerfil_DropDown(object sender, EventArgs e)
        {
            try
            {
                cbxPerfil.Items.Clear();

                foreach (var item in Directory.GetDirectories(txtCaminho.Text))
                {
                    // Strips the card path and a trailing separator to leave the folder name: with
                    // path "C:\Card", "C:\Card\Profile1" becomes "Profile1".
                    cbxPerfil.Items.Add(item.ToString().Replace((txtCaminho.Text + @"\").Replace('\\', Path.DirectorySeparatorChar), ""));
                }
            }
            catch (Exception)
            {
                MessageBox.Show(I18n.TXT("@JD_IMP_Erro_13") + ".");
            }
        }

        /// <summary>
        /// Runs after the user leaves the drop-down and sets which options are available. No
        /// selection disables everything and empties both lists. A selection enables what the
        /// checked mode allows and always enables elevation. The import button is enabled here only
        /// in guidance mode; the other modes rely on CarregaPerfil to enable it when it does so.
        /// </summary>
        private void cbxPerfil_DropDownClosed(object sender, EventArgs e)
        {
            if (cbxPerfil.SelectedIndex == -1)
            {
                btnImport.Enabled = false;

                rdbPonto.Enabled = false;
                rdbLinha.Enabled = false;
                rdbPoligono.Enabled = false;
                rdbGS.Enabled = false;
                rdbTrator.Enabled = false;
                rdbImp.Enabled = false;
                rdbCompleto.Enabled = false;
                rdbZ.Enabled = false;
                ckbElev.Enabled = false;
                ckbSurface.Enabled = false;
                lsbDisponiveis.Items.Clear();
                lsbPexportar.Items.Clear();
            }
            else
            {
                if (rdbGuidance.Checked == true)
                {
                    btnImport.Enabled = true;

                    rdbPonto.Enabled = true;
                    rdbLinha.Enabled = true;
                    rdbPoligono.Enabled = true;
                    rdbGS.Enabled = true;
                    rdbTrator.Enabled = true;
                    rdbImp.Enabled = true;
                    rdbCompleto.Enabled = true;
                    rdbZ.Enabled = true;
                    // btnAplicacoes is disabled in every mode that has a profile selected.
                    btnAplicacoes.Enabled = false;
                }
                else if (rdbSWM.Checked == true)
                {
                    btnImport.Enabled = false;

                    rdbPonto.Enabled = false;
                    rdbLinha.Enabled = false;
                    rdbPoligono.Enabled = false;
                    rdbGS.Enabled = false;
                    rdbTrator.Enabled = false;
                    rdbImp.Enabled = false;
                    rdbCompleto.Enabled = false;
                    rdbZ.Enabled = false;
                    btnAplicacoes.Enabled = false;
                }
                else if (rdbCTL.Checked == true)
                {
                    btnImport.Enabled = false;

                    rdbPonto.Enabled = false;
                    // Control-track, AB line and AB curve modes leave line output as the only
                    // geometry choice.
                    rdbLinha.Enabled = true;
                    rdbPoligono.Enabled = false;
                    rdbGS.Enabled = false;
                    rdbTrator.Enabled = false;
                    rdbImp.Enabled = false;
                    rdbCompleto.Enabled = false;
                    rdbZ.Enabled = false;
                    btnAplicacoes.Enabled = false;
                }
                else if (rdbABLine.Checked == true)
                {
                    btnImport.Enabled = false;

                    rdbPonto.Enabled = false;
                    rdbLinha.Enabled = true;
                    rdbPoligono.Enabled = false;
                    rdbGS.Enabled = false;
                    rdbTrator.Enabled = false;
                    rdbImp.Enabled = false;
                    rdbCompleto.Enabled = false;
                    rdbZ.Enabled = false;
                    btnAplicacoes.Enabled = false;
                }
                else if (rdbABCurve.Checked == true)
                {
                    btnImport.Enabled = false;

                    rdbPonto.Enabled = false;
                    rdbLinha.Enabled = true;
                    rdbPoligono.Enabled = false;
                    rdbGS.Enabled = false;
                    rdbTrator.Enabled = false;
                    rdbImp.Enabled = false;
                    rdbCompleto.Enabled = false;
                    rdbZ.Enabled = false;
                    btnAplicacoes.Enabled = false;
                }

                ckbElev.Enabled = true;
            }
        }

        /// <summary>
        /// Elevation options apply only in guidance mode. Surface can be chosen only while
        /// elevation is checked, and unchecking elevation clears surface as well. cbxCota is reset
        /// to its first item on every change and stays usable only while elevation is on.
        /// </summary>
        private void ckbElev_CheckedChanged(object sender, EventArgs e)
        {
            if (rdbGuidance.Checked == true)
            {
                if (ckbElev.Checked == true)
                {
                    ckbSurface.Enabled = true;
                }
                else
                {
                    ckbSurface.Checked = false;
                    ckbSurface.Enabled = false;
                }

                cbxCota.SelectedIndex = 0;

                cbxCota.Enabled = ckbElev.Checked;
            }
        }

        /// <summary>
        /// Any mode change clears the profile selection, so the user must pick the profile again
        /// before the options are re-enabled.
        /// </summary>
        private void rdbGuidance_CheckedChanged(object sender, EventArgs e)
        {
            cbxPerfil.SelectedIndex = -1;
        }

        private void rdbSWM_CheckedChanged(object sender, EventArgs e)
        {
            cbxPerfil.SelectedIndex = -1;

            // CheckedChanged also fires on the button being unchecked, so the Checked test makes
            // only the newly selected mode lock cbxCota to its first item.
            if (rdbSWM.Checked == true)
            {
                cbxCota.SelectedIndex = 0;

                cbxCota.Enabled = false;
            }
        }

        private void rdbCTL_CheckedChanged(object sender, EventArgs e)
        {
            cbxPerfil.SelectedIndex = -1;

            if (rdbCTL.Checked == true)
            {
                cbxCota.SelectedIndex = 0;

                cbxCota.Enabled = false;
            }
        }

        /// <summary>
        /// Handles the AB line button; the AB curve button has its own handler below.
        /// </summary>
        private void rdbAB_CheckedChanged(object sender, EventArgs e)
        {
            cbxPerfil.SelectedIndex = -1;

            if (rdbABLine.Checked == true)
            {
                cbxCota.SelectedIndex = 0;

                cbxCota.Enabled = false;
            }
        }

        private void rdbABCurve_CheckedChanged(object sender, EventArgs e)
        {
            cbxPerfil.SelectedIndex = -1;

            if (rdbABCurve.Checked == true)
            {
                cbxCota.SelectedIndex = 0;

                cbxCota.Enabled = false;
            }
        }

        /// <summary>
        /// Fires when point output is both checked and unchecked. Either way, the full output
        /// option is enabled and selected.
        /// </summary>
        private void rdbPonto_CheckedChanged(object sender, EventArgs e)
        {
            rdbCompleto.Enabled = true;
            rdbCompleto.Checked = true;
        }

        /// <summary>
        /// Also fires when line output is unchecked, which disables distLimite. In both directions,
        /// full output is disabled and rdbZ is selected.
        /// </summary>
        private void rdbLinha_CheckedChanged(object sender, EventArgs e)
        {
            distLimite.Enabled = rdbLinha.Checked;
            rdbCompleto.Enabled = false;
            rdbZ.Checked = true;
        }

        /// <summary>
        /// Allows digits only. When any character fails Char.IsNumber, the last character is
        /// dropped and the caret moves to the end: typing "12a" leaves "12".
        /// </summary>
        private void distLimite_TextChanged(object sender, EventArgs e)
        {
            var txt = distLimite.Text;

            foreach (var item in txt)
            {
                if (!Char.IsNumber(item))
                {
                    distLimite.Text = txt.Remove(txt.Length - 1);
                    distLimite.Select(distLimite.Text.Length, 0);
                }
            }
        }

        /// <summary>
        /// Needs at least one entry in lsbPexportar. After InvestigaAplicacao runs, an empty
        /// treeViewChem produces an error message. With nothing to export, the tree is just
        /// cleared.
        /// </summary>
        private void btnAplicacoes_Click(object sender, EventArgs e)
        {
            if (lsbPexportar.Items.Count > 0)
            {
                InvestigaAplicacao();

                if (treeViewChem.Nodes.Count <= 0)
                {
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_14") + ".");
                }
            }
            else
            {
                treeViewChem.Nodes.Clear();
            }
        }

        /// <summary>
        /// Standard WinForms disposal: the designer-created components container is disposed only
        /// on explicit disposal, then the base form cleans up.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }
    }
}
