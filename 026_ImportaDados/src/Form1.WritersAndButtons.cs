/*
 * Turns decoded coordinate lists into WGS84 shapefiles under _dirDados, pulls values and
 * navigation references out of RCD log blocks, and runs the form's import, folder and list
 * controls. The button handlers check the user's choices, lock the controls and start the shared
 * BackgroundWorker bgw with a command string ("Importa" or "CarregaPerfil"). The line writers take
 * that worker and its DoWorkEventArgs so they can stop on cancellation, and they update pbrImport
 * through Invoke from the worker thread. Each line writer splits one vertex list into separate
 * lines at marker vertices and pairs line i with attribute row Dados[i].
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;
using DotSpatial.Data;
using DotSpatial.Topology;
using System.Data;
using RallaRia.VALVIDEX.Models.RCD.Log;
using RallaRia.VALVIDEX.ModelsImpl.RCD.Log;
using RallaRia.VALVIDEX.SpatialTools.Interfaces.Operation;
using RallaRia.VALVIDEX.ModelsImpl.RCD.Blocks;
using RallaRia.VALVIDEX.ModelsImpl.RCD.Log.Blocks;
using RallaRia.VALVIDEX.Models.RCD.Log.MobileSystem;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using RallaRia.UnitSystem;
using RallaRia.RepresentationSystem;
using Ookii.Dialogs.WinForms;
using AGK_Translation_Loader;
using RallaRia.VALVIDEX.ModelsImpl.RCD.Log.Blocks.MobileSystem;

namespace ImportaDados
{
    public partial class Form1 : Form
    {
        #region Cria shape Linha FLAGS
        /// <summary>
        /// Builds one line feature per vertex run and saves them as the next numbered FLAGS_
        /// shapefile. The num argument is ignored on entry and replaced by a count of existing
        /// files. On cancellation it stops splitting or adding features, but whatever features were
        /// already added are still saved.
        /// </summary>
        private void CriaShapeLinha_FLAGS(int num, List<List<string>> Dados, List<Coordinate> vertices, BackgroundWorker worker, DoWorkEventArgs e)
        {
            // Lvertices collects the finished runs and Listvert is the run being built.
            List<List<Coordinate>> Lvertices = new List<List<Coordinate>>();
            List<Coordinate> Listvert = new List<Coordinate>();
            for (int i = 0; i < vertices.Count; i++)
            {
                if (worker.CancellationPending == true)
                {
                    e.Cancel = true;
                    break;
                }
                // A vertex whose Z rounds to 1000 is a separator and is not drawn. For example, Z
                // values 0,0,1000,0,1000,1000,0 give three runs of 2, 1 and 1 points. The Count
                // check keeps back-to-back separators, or one at the start, from adding empty
                // runs.
                if (Math.Round(vertices[i].Z) == 1000)
                {
                    if (Listvert.Count > 0)
                    {
                        Lvertices.Add(Listvert);
                        Listvert = new List<Coordinate>();
                    }
                }
                else
                    Listvert.Add(vertices[i]);
            }
            // Closes the last run, since the input need not end with a separator.
            if (Listvert.Count > 0)
                Lvertices.Add(Listvert);
            if (Lvertices.Count > 0)
            {
                FeatureSet fs = new FeatureSet(FeatureType.Line);
                Feature f = new Feature();
                // Progress bar members must be set on the UI thread, so the range is set through
                // Invoke. One step is counted per run.
                pbrImport.Invoke(new Action(() =>
                {
                    pbrImport.Minimum = 0;
                    pbrImport.Maximum = Lvertices.Count;
                }));
                // Adding a column that is already there throws, and the catch swallows it, so the
                // column set is added only once.
                try
                {
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FLAG"), typeof(string)));
                }
                catch { }
                // Feature i is read back by index right after it is added, so attribute row
                // Dados[i] must line up with run i. Dados needs at least as many rows as there are
                // runs, each with at least four fields.
                for (int i = 0; i < Lvertices.Count; i++)
                {
                    if (worker.CancellationPending == true)
                    {
                        e.Cancel = true;
                        break;
                    }
                    // If building a feature or filling its row throws, for example because Dados
                    // is too short, that run's error is swallowed and the loop moves on.
                    try
                    {
                        f = new Feature(new LineString(Lvertices[i]));
                        fs.Features.Add(f);
                        fs.Features[i].DataRow.BeginEdit();
                        fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = Dados[i][0];
                        fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = Dados[i][1];
                        fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = Dados[i][2];
                        fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_FLAG")] = Dados[i][3];//Flags
                        fs.Features[i].DataRow.EndEdit();
                    }
                    catch (Exception) { }
                    pbrImport.Invoke(new Action(() =>
                    {
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                        // Percent done is 100 / Maximum * Value. With 4 runs, after the first step
                        // this is 100 / 4 * 1 = 25.
                        double porc = 100.0 / pbrImport.Maximum * pbrImport.Value;
                        // The label is drawn straight onto the bar after Refresh, so it stays
                        // visible only until the bar next repaints.
                        pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_FLAGS3") + " (" + porc.ToString("#") + "%)", new System.Drawing.Font("Arial", 10.25f, System.Drawing.FontStyle.Bold), System.Drawing.Brushes.Red, new System.Drawing.PointF(pbrImport.Width / 2 - 150, pbrImport.Height / 2 - 8));
                    }));
                }
                if (fs.Features.Count > 0)
                {
                    try
                    {
                        // The file number is one more than the count of FLAGS_*.shp files already
                        // in the folder. If some files in the sequence have been deleted, the new
                        // name can match an existing file.
                        num = Directory.GetFiles(_dirDados, "FLAGS_*.shp", SearchOption.TopDirectoryOnly).Length + 1;
                        string numero;
                        // Pads the number to three digits. For example, 7 becomes "007", 42
                        // becomes "042", and 100 or more is used as is.
                        if (num < 10)
                            numero = "00" + num.ToString();
                        else if (num > 9 && num < 100)
                            numero = "0" + num.ToString();
                        else
                            numero = num.ToString();
                        string fileToWrite = (_dirDados + ("\\FLAGS_" + (numero + ".shp")));
                        fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984;
                        // SaveAs is called with overwrite false, and any write error is swallowed,
                        // so nothing is reported if the save fails.
                        fs.SaveAs(fileToWrite, false);
                    }
                    catch (Exception) { }
                }
            }
        }
        #endregion
        #region Cria shape Linha AB
        /// <summary>
        /// Uses the same split-and-pair steps as CriaShapeLinha_FLAGS, but writes a fixed file name
        /// and stores an item and a direction for each line. The num argument is not used.
        /// </summary>
        private void CriaShapeLinha_AB(int num, List<List<string>> Dados, List<Coordinate> vertices, BackgroundWorker worker, DoWorkEventArgs e)
        {
            List<List<Coordinate>> Lvertices = new List<List<Coordinate>>();
            List<Coordinate> Listvert = new List<Coordinate>();
            for (int i = 0; i < vertices.Count; i++)
            {
                if (worker.CancellationPending == true)
                {
                    e.Cancel = true;
                    break;
                }
                if (Math.Round(vertices[i].Z) == 1000)
                {
                    if (Listvert.Count > 0)
                    {
                        Lvertices.Add(Listvert);
                        Listvert = new List<Coordinate>();
                    }
                }
                else
                    Listvert.Add(vertices[i]);
            }
            if (Listvert.Count > 0)
                Lvertices.Add(Listvert);
            if (Lvertices.Count > 0)
            {
                FeatureSet fs = new FeatureSet(FeatureType.Line);
                Feature f = new Feature();
                pbrImport.Invoke(new Action(() =>
                {
                    pbrImport.Minimum = 0;
                    pbrImport.Maximum = Lvertices.Count;
                }));
                try
                {
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
                    // This column name is fixed rather than translated, and it must match the key
                    // used when the row is filled below.
                    fs.DataTable.Columns.Add(new DataColumn("Item", typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Direcao"), typeof(double)));
                }
                catch { }

                for (int i = 0; i < Lvertices.Count; i++)
                {
                    if (worker.CancellationPending == true)
                    {
                        e.Cancel = true;
                        break;
                    }
                    try
                    {
                        f = new Feature(new LineString(Lvertices[i]));
                        fs.Features.Add(f);
                        fs.Features[i].DataRow.BeginEdit();
                        fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = Dados[i][0];
                        fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = Dados[i][1];
                        fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = Dados[i][2];
                        fs.Features[i].DataRow["Item"] = Dados[i][3];
                        fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_Direcao")] = Convert.ToDouble(Dados[i][4]);//Direcao
                        fs.Features[i].DataRow.EndEdit();
                    }
                    catch (Exception) { }
                    pbrImport.Invoke(new Action(() =>
                    {
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                        double porc = 100.0 / pbrImport.Maximum * pbrImport.Value;
                        pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LAB2") + " (" + porc.ToString("#") + "%)", new System.Drawing.Font("Arial", 10.25f, System.Drawing.FontStyle.Bold), System.Drawing.Brushes.Red, new System.Drawing.PointF(pbrImport.Width / 2 - 150, pbrImport.Height / 2 - 8));
                    }));
                }
                if (fs.Features.Count > 0)
                {
                    try
                    {
                        // The name is always UNICO.shp, so each run targets the same file, and
                        // SaveAs is called with overwrite false.
                        string fileToWrite = (_dirDados + "\\UNICO.shp");
                        fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984;
                        fs.SaveAs(fileToWrite, false);
                    }
                    catch (Exception) { }
                }
            }
        }
        #endregion
        #region Cria shape Pontos SWM
        /// <summary>
        /// Writes a PointZ shapefile from the vertices. Each feature row holds its vertex's Z as
        /// elevation, plus the shared client (c), farm (fa) and field (t) values. Unlike the line
        /// writers, it takes no worker, so it cannot be cancelled and shows no progress.
        /// </summary>
        private void CriaShapePontos_SWM(int num, string t, string fa, string c, List<Coordinate> vertices)
        {
            Feature myFeature = new Feature();
            myFeature.ShapeType = DotSpatial.Data.ShapeType.PointZ;
            FeatureSet fs = new FeatureSet(FeatureType.Point);
            fs.CoordinateType = CoordinateType.Z;
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Elevacao"), typeof(double)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));

            try
            {
                // All vertices are passed to Features.Add in one call. If this throws, the error
                // is swallowed and the feature set may stay empty, so no file is written.
                fs.Features.Add(vertices);
            }
            catch (Exception) { }

            // Pairs feature i with vertex i. If a feature index does not exist, the exception is
            // swallowed and that vertex is skipped.
            for (int i = 0; i < vertices.Count; i++)
            {
                try
                {
                    fs.Features[i].DataRow.BeginEdit();
                    fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_Elevacao")] = vertices[i].Z;
                    fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = c;
                    fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = fa;
                    fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = t;
                    fs.Features[i].DataRow.EndEdit();
                }
                catch (Exception) { }
            }
            if (fs.Features.Count > 0)
            {

                // The wildcard matches any .shp whose name contains "Transfer", not only Transfer_
                // files, so other matching files also raise the next number.
                num = Directory.GetFiles(_dirDados, "*Transfer*.shp", SearchOption.TopDirectoryOnly).Length + 1;
                string numero;
                if (num < 10)
                    numero = "00" + num.ToString();
                else if (num > 9 && num < 100)
                    numero = "0" + num.ToString();
                else
                    numero = num.ToString();
                string strD = (_dirDados + ("\\Transfer_" + (numero + ".shp")));
                fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984;
                // Overwrite is true here, and there is no try block, so a write error goes up to
                // the caller.
                fs.SaveAs(strD, true);
            }
        }
        #endregion
        #region Elementos
        /// <summary>
        /// Reads only variable-rate columns. For a null element or a non-VR element it returns null
        /// and adds nothing to propi. If formatting the number fails, "0.00" is added instead. The
        /// val argument is left untouched.
        /// </summary>
        private static ISpatialValue FetchMeterValuesForMap(IEquipmentElement elem, ref DefinedTypeValue val, ref VariableNumber num, List<String> propi)
        {
            ISpatialValue sv = null;
            if (elem != null && elem.IsVRColumn)
            {
                sv = elem.VRSpatialColumn.Value;
                // The cast assumes a VR column's value is a number representation, and it is
                // outside the try block, so a value of another type throws to the caller.
                num = ((ISpatialValueRepresentationNumber)sv).Value;
                try
                {
                    propi.Add(num.ToString(false, false));
                }
                catch (System.Exception)
                {
                    propi.Add("0.00");
                }
            }
            return sv;
        }
        /// <summary>
        /// Adds one text entry to propi for any non-null element. A VR column adds its number
        /// through num, and any other element adds its defined-type value through val, so the
        /// caller can tell which ref argument was set. A formatting failure adds an empty string
        /// instead, which keeps the entry count steady.
        /// </summary>
        private static ISpatialValue FetchMeterValues(IEquipmentElement elem, ref DefinedTypeValue val, ref VariableNumber num, List<String> propi)
        {
            ISpatialValue sv = null;
            if (elem != null)
            {
                if (elem.IsVRColumn)
                {
                    sv = elem.VRSpatialColumn.Value;
                    num = ((ISpatialValueRepresentationNumber)sv).Value;
                    try
                    {
                        propi.Add(num.ToString(false, false));
                    }
                    catch (Exception)
                    {
                        propi.Add("");
                    }
                }
                else
                {
                    sv = elem.DTSpatialColumn.Value;
                    val = ((ISpatialValueDefinedType)sv).Value;
                    try
                    {
                        propi.Add(val.ToString());
                    }
                    catch (Exception)
                    {
                        propi.Add("");
                    }
                }
            }
            return sv;
        }
        #endregion
        #region Veiculos
        private static INavigationReference GetVehicleGPSNavigationReference(ILogBlock logBlock)
        {
            return GetNavigationReference(logBlock, 5140);
        }
        private static INavigationReference GetImplementGPSNavigationReference(ILogBlock logBlock)
        {
            return GetNavigationReference(logBlock, 5142);
        }
        /// <summary>
        /// Searches the equipment configurations in order and returns the first navigation
        /// reference whose type has the given domain tag, or null if none match. References without
        /// a navigation type are skipped.
        /// </summary>
        private static INavigationReference GetNavigationReference(ILogBlock logBlock, int domainTag)
        {
            foreach (IEquipmentConfiguration cfg in logBlock.ConfigBlock.EquipmentConfigurations)
            {
                foreach (INavigationReference navRef in cfg.NavigationReferences)
                {
                    if (navRef.NavigationType != null && navRef.NavigationType.EnumerationMember.DomainTag == domainTag)
                    {
                        return navRef;
                    }
                }
            }
            return null;
        }
        #endregion


        /// <summary>
        /// Checks the selections in order and shows the first error that applies. Only when import
        /// is approved does it lock the inputs and start the background "Importa" job.
        /// </summary>
        private void btnImport_Click(object sender, EventArgs e)
        {
            bool bImport = false;
            // Stops if no item has been chosen to export.
            if (lsbPexportar.Items.Count == 0)
            {
                MessageBox.Show(I18n.TXT("@JD_IMP_Erro_5"));
                lblStatus.Text = " ";
            }
            else if (rdbLinha.Checked == false && rdbPoligono.Checked == false && rdbPonto.Checked == false || txtCaminho.Text == "")
            {
                MessageBox.Show(I18n.TXT("@JD_IMP_Erro_6"));
                lblStatus.Text = " ";
            }
            else if (lsbPexportar.Items.Count > 3 && rdbGuidance.Checked == true && rdbCompleto.Checked == true && rdbPonto.Checked == true)
            {
                if (MessageBox.Show(I18n.TXT("@JD_IMP_Erro_7"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    bImport = true;
                }
                else
                {
                    bImport = false;
                }
            }
            else
            {
                if (treeViewChem.Nodes.Count > 0)
                {
                    // When the tree has nodes, the selected nodes are gathered first. An empty
                    // _LAplicacoes then triggers a Yes/No/Cancel prompt, and both No and Cancel
                    // stop the import.
                    PegaNodesSelecionados();
                    if (_LAplicacoes.Count == 0)
                    {
                        if (MessageBox.Show(I18n.TXT("@JD_IMP_Erro_8"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            bImport = true;
                        }
                        else
                        {
                            bImport = false;
                        }

                    }
                    else
                    {
                        bImport = true;
                    }
                }
                else
                {
                    bImport = true;
                }

            }
            if (bImport == true)
            {
                // Input controls are disabled so the settings cannot change while the worker runs.
                // Only btnStop is enabled.
                rdbGuidance.Enabled = false;
                rdbSWM.Enabled = false;
                rdbCTL.Enabled = false;
                rdbABLine.Enabled = false;
                rdbABCurve.Enabled = false;
                rdbPonto.Enabled = false;
                rdbTrator.Enabled = false;
                rdbCompleto.Enabled = false;
                rdbPonto.Enabled = false;
                rdbLinha.Enabled = false;
                rdbPoligono.Enabled = false;
                rdbGS.Enabled = false;
                rdbImp.Enabled = false;
                btnImport.Enabled = false;
                rdbCompleto.Enabled = false;
                rdbZ.Enabled = false;
                ckbElev.Enabled = false;
                cbxPerfil.Enabled = false;
                btnEsquerda.Enabled = false;
                btnDireita.Enabled = false;
                lsbDisponiveis.Enabled = false;
                lsbPexportar.Enabled = false;
                btnStop.Enabled = true;
                ckbFlags.Enabled = false;
                // CancelaBackgroundSafe runs before RunWorkerAsync, which throws if the worker is
                // still busy.
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("Importa");
            }
        }

        private void btnSair_Click(object sender, EventArgs e)
        {
            try
            {
                // Writes "0" to RETORNO.TXT in the data folder, replacing its content. A write
                // failure is ignored, so the program exits either way.
                StreamWriter arquivo = new StreamWriter(_dirDados + "\\RETORNO.TXT", false);
                arquivo.WriteLine("0");
                arquivo.Close();
            }
            catch { }
            Application.Exit();
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Escape closes the form. The key is still passed to the base handler.
            if (keyData == Keys.Escape)
            {
                Close();
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }
        private void btnDireita_Click(object sender, EventArgs e)
        {
            try
            {
                foreach (object coun in lsbDisponiveis.SelectedItems)
                {
                    lsbPexportar.Items.Add(coun);
                }
                // The paired i--, i++ keeps i at 0, so each pass removes the first item still
                // selected. The loop ends once the removals have emptied SelectedItems. Items are
                // removed by their ToString value.
                for (int i = 0; i < lsbDisponiveis.SelectedItems.Count; i--, i++)
                {
                    lsbDisponiveis.Items.Remove(lsbDisponiveis.SelectedItems[i].ToString());
                }
                // Setting Sorted re-sorts both lists after the move.
                lsbDisponiveis.Sorted = true;
                lsbPexportar.Sorted = true;
                // The applications button is enabled only in guidance mode.
                if (rdbGuidance.Checked == true)
                {
                    btnAplicacoes.Enabled = true;
                }
            }
            catch (Exception)
            {
                MessageBox.Show(I18n.TXT("@JD_IMP_Erro_9"));
            }
        }

        private void btnEsquerda_Click(object sender, EventArgs e)
        {
            try
            {
                foreach (object coun in lsbPexportar.SelectedItems)
                {
                    lsbDisponiveis.Items.Add(coun);
                }
                // Uses the same hold-at-0 removal as btnDireita_Click, moving the selection back
                // to the available list.
                for (int i = 0; i < lsbPexportar.SelectedItems.Count; i--, i++)
                {
                    lsbPexportar.Items.Remove(lsbPexportar.SelectedItems[i].ToString());
                }
                lsbDisponiveis.Sorted = true;
                lsbPexportar.Sorted = true;
                // With nothing left to export, the applications button is disabled.
                if (lsbPexportar.Items.Count == 0)
                {
                    btnAplicacoes.Enabled = false;
                }
            }
            catch (Exception)
            {
                MessageBox.Show(I18n.TXT("@JD_IMP_Erro_10"));
            }
        }

        private void btnAbrir_Click(object sender, EventArgs e)
        {
            string dirInit;
                dirInit = txtCaminho.Text;
            if (string.IsNullOrEmpty(dirInit))
            {
                dirInit = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            }
            dirInit += "\\";
            
            VistaFolderBrowserDialog dlgAbrir = new VistaFolderBrowserDialog();
            dlgAbrir.Description = I18n.TXT("@JD_IMP_btnAbrir_click");
            dlgAbrir.ShowNewFolderButton = true;
            dlgAbrir.UseDescriptionForTitle = true;

            if (dlgAbrir.ShowDialog() == DialogResult.OK)
            {
                dirInit = dlgAbrir.SelectedPath;
                // A folder is accepted only if its name ending matches the selected device option.
                // For GS3 the profile list is enabled and loading waits for a profile choice. For
                // GS2 profile loading starts in the background right away.
                if (dlgAbrir.SelectedPath.EndsWith("GS3_2630") && rdbGS3.Checked == true)
                {
                    txtCaminho.Text = dlgAbrir.SelectedPath;
                    cbxPerfil.Enabled = true;
                }
                else if (dlgAbrir.SelectedPath.EndsWith("RCD") && rdbGS2.Checked == true)
                {
                    txtCaminho.Text = dlgAbrir.SelectedPath;
                    cbxPerfil.Enabled = false;
                    CancelaBackgroundSafe();
                    bgw.RunWorkerAsync("CarregaPerfil");
                }
                else
                {
                    // Any other folder clears the path and the profile selection. A SelectedIndex
                    // of -1 is ignored by cbxPerfil_SelectedIndexChanged, so no load starts.
                    txtCaminho.Text = "";
                    cbxPerfil.Enabled = false;
                    cbxPerfil.SelectedIndex = -1;
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_11"));
                }
                
            }
        }

        private void cbxPerfil_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Every real profile selection restarts the background "CarregaPerfil" load. Clearing
            // the selection does nothing.
            if (cbxPerfil.SelectedIndex > -1)
            {
                CancelaBackgroundSafe();
                bgw.RunWorkerAsync("CarregaPerfil");
            }
        }
    }
}
