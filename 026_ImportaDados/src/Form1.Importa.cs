/*
 * Imports the card chosen in txtCaminho on a background worker and exports the items listed in
 * lsbPexportar as shape files in _dirDados, in one of five modes picked by radio buttons: logs,
 * surface-water surveys, curves, AB lines or AB curves. Each mode builds a card model from a
 * factory, matches model streams to list items by alias text, and passes each match to a Percorre
 * or CriaShape helper that writes per-item files. Meanwhile the shared members QtCorrompidos and
 * QtSemPontos count corrupt and empty results. After exporting, a mode writes a status code to
 * RETORNO.TXT, merges the per-item files into UNICO.shp and UNICO - LIM.shp, hands those paths to
 * SalvaLista, appends to LTRANSFER.TXT and clears the transfer files with LimpaDir. Check boxes
 * and radio buttons are read directly from the worker thread, while the profile combo box and the
 * progress bar go through Invoke, and cancellation is polled before each unit of work.
 */
using AGK_Translation_Loader;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.Enums;
using RallaRia.VALVIDEX.Models.RCD.Log;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.VALVIDEX.ModelsImpl.Factories;
using RallaRia.VALVIDEX.ModelsImpl;
using Ookii.Dialogs.WinForms;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Media;
using System.Windows.Forms;

namespace ImportaDados
{
    public partial class Form1 : Form
    {

        /// <summary>
        /// Runs one export mode, chosen by the first checked of rdbGuidance, rdbSWM, rdbCTL,
        /// rdbABLine and rdbABCurve; with none checked it falls straight through to
        /// Application.Exit. The worker is polled for CancellationPending, and e is used only to
        /// set Cancel, so the caller can tell a cancelled run from a finished one. Every early
        /// return skips the final Application.Exit, while a branch that runs to its end reaches it.
        /// </summary>
        private void Importa(System.ComponentModel.BackgroundWorker worker, System.ComponentModel.DoWorkEventArgs e)
        {

            // Setting e.Cancel before returning tells the worker's completion handler that the run
            // was cancelled rather than finished. The same check is repeated inside every loop
            // below.
            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return;
            }

            // Log mode has the most steps. For each item it imports and exports logs, then
            // boundaries, then optional flags. It then either reports through RETORNO.TXT or
            // switches the source radio, and finally merges the per-item files into the two UNICO
            // layers.
            if (rdbGuidance.Checked == true) //LOGs
            {
                // QTLOG is declared here as a local, so it hides the form member of the same name
                // that the other modes read; the counts gathered in this mode stay inside this
                // block.
                IRcdStream stream1;
                IImport logStream1;
                List<IRcdStream>.Enumerator enumerator1;
                int QTLOG;
                bool temPontos, usaVR;
                int tipoExporta;
                int tipoX;
                string flag;
                string logFile;
                GS3ModelFactory factory;
                RcdCardModel model;
                bool perCompl;

                // temPontos and usaVR are used only for the EquipmentDynamicsInfo call below;
                // tipoExporta and tipoX get their real values from the radio buttons.
                temPontos = true;
                usaVR = true;
                tipoExporta = 1;
                tipoX = 1;
                // The instance is discarded, so only the constructor's own effects matter here.
                new EquipmentDynamicsInfo(temPontos, usaVR, 2000, 2000, 14.0, 18.0);

                // The text box is read from the worker thread without Invoke, and its text is
                // passed to the factory exactly as typed.
                logFile = txtCaminho.Text;
                // The factory is built from the card path in txtCaminho and the host id. Every
                // branch repeats this step.
                factory = RallaRia.VALVIDEX.ModelsImpl.Factories.GS3ModelFactory.Create(logFile, _hostID);

                // The combo box belongs to the UI thread, so it is read through Invoke. The
                // profile must be selected before CreateCardModel, because the model is built for
                // that profile.
                cbxPerfil.Invoke(new Action(delegate
                {
                    // A null SelectedItem makes ToString throw inside the delegate, and Invoke
                    // rethrows that exception on the worker thread, outside any try.
                    factory.SelectProfile(cbxPerfil.SelectedItem.ToString());
                }));

                // Every stream lookup below queries this single model, which is built once for the
                // selected profile.
                model = factory.CreateCardModel();

                // This true value is replaced by rdbCompleto.Checked before perCompl is first
                // read.
                perCompl = true;

                // "24" is the value passed to PercorreLog in point and polygon modes. Line mode
                // replaces it with the text typed in distLimite, unvalidated.
                flag = "24";

                // Export geometry: 1 = line, 2 = point, 3 = polygon. If no radio is checked, the
                // default of 1 stays.
                if (rdbLinha.Checked)
                {
                    tipoExporta = 1;
                    flag = distLimite.Text;
                }
                else if (rdbPonto.Checked)
                {
                    tipoExporta = 2;
                }
                else if (rdbPoligono.Checked)
                {
                    tipoExporta = 3;
                }

                // tipoX is 1, 2 or 3 for rdbGS, rdbTrator or rdbImp. It is passed through to
                // PercorreLog unchanged.
                if (rdbGS.Checked)
                {
                    tipoX = 1;
                }
                else if (rdbTrator.Checked)
                {
                    tipoX = 2;
                }
                else if (rdbImp.Checked)
                {
                    tipoX = 3;
                }

                // perCompl also decides below whether the merged point file gets the full
                // attribute column set or only elevation.
                perCompl = rdbCompleto.Checked;

                // total is captured before the loop and used only in the flag label; with five
                // items, the third one shows as "Item 3/5".
                int total = lsbPexportar.Items.Count;
                // countExportados starts at 1 and numbers the output of each helper call. It is
                // shared by logs, boundaries and flags, so their numbering runs on across all
                // three.
                int countExportados = 1;

                // QTLOG counts every log stream matched across all selected items. At the end it
                // is compared with QtSemPontos to decide whether every log came out empty.
                QTLOG = 0;
                // ok holds the latest PercorreLog result and decides whether the counter moves;
                // exportou remembers whether any call so far returned true.
                bool ok = false;
                bool exportou = false;

                // One pass per item in the export list. Each pass handles that item's log streams,
                // then its field streams, then, when ckbFlags is checked, its flag streams.
                for (int j = 0; j < lsbPexportar.Items.Count; j++)
                {
                    // Cancellation is checked before each item, again before each log, field and
                    // flag, and inside the merges below.
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // A stream belongs to the item only when its Alias equals the item text
                    // exactly. A stream whose Alias throws is skipped by the empty catch.
                    List<IRcdStream> streams = new List<IRcdStream>();

                    // GetStreams is called afresh for each item, so with N items and M log streams
                    // the alias test runs N times M times.
                    foreach (IRcdStream stream in model.GetStreams(TargetStreamType.LogStream))
                    {

                        try
                        {
                            if (stream.Alias == lsbPexportar.Items[j].ToString())
                            {
                                streams.Add(stream);
                            }
                        }
                        catch
                        {

                        }
                    }

                    // The bar is reset for each item and sized to the number of matched log
                    // streams. QTLOG is added to inside the same Invoke so that it reads the same
                    // count.
                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Value = 0;
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = streams.Count;
                        // Invoke waits for the delegate to finish, so QTLOG and the bar maximum
                        // are both set before the first log of the item is processed.
                        QTLOG += pbrImport.Maximum;
                    }));

                    // streams is replaced only after this loop ends, so the enumerator walks the
                    // list built for this item.
                    enumerator1 = streams.GetEnumerator();


                    while (enumerator1.MoveNext())
                    {
                        stream1 = enumerator1.Current;
                        // Both casts run outside the try. A log stream that is not also an
                        // ILogStream and an IImport throws InvalidCastException and ends the
                        // worker.
                        ILogStream stream = (ILogStream)stream1;
                        logStream1 = (IImport)stream1;
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // The stream must be imported before ProcessSpatialLayers can run. A
                        // failure in either step counts the log as corrupt in QtCorrompidos and
                        // skips it without export.
                        try
                        {
                            logStream1.Import();
                            stream.ProcessSpatialLayers();
                        }
                        catch (Exception ex)
                        {
                            QtCorrompidos++;
                            continue;
                        }

                        // When _LAplicacoes has entries, a log is kept only if some entry has the
                        // same field alias and the same chemical text. A log whose first config
                        // block has no chemical type or chemical throws on the [0] index and is
                        // skipped by the catch.
                        if (_LAplicacoes.Count > 0)
                        {
                            try
                            {
                                // Only the first log block feeds the filter, and within it only
                                // the first chemical type and the first chemical; other blocks of
                                // the same log are not consulted.
                                string aplicacao = stream.LogBlocks[0].ConfigBlock.Setup.ChemicalTypes[0].Name;
                                string produto = stream.LogBlocks[0].ConfigBlock.Setup.Chemicals[0].Name;

                                // The key is built as "<type>: <product>". For example, type "A"
                                // and product "B" give "A: B", and the entry's chemical must equal
                                // that text exactly.
                                if (_LAplicacoes.Where(x => x.talhao == stream.Alias & x.chemical == aplicacao + ": " + produto).ToList().Count == 0)
                                {
                                    continue;
                                }
                            }
                            catch (Exception ex)
                            {
                                continue;
                            }
                        }

                        // PercorreLog returns true when it exported the log. Only then does
                        // countExportados advance, so failed logs leave no gap in the numbering.
                        ok = PercorreLog(stream, countExportados, j + 1, tipoExporta, tipoX, perCompl, cbxCota.SelectedIndex, flag, worker, e);

                        // Once set, exportou stays true. It decides below whether RETORNO.TXT is
                        // written or the user is asked to retry with another source.
                        if (!exportou & ok)
                        {
                            exportou = true;
                        }
                        lblStatus.Text = "";
                        if (ok)
                        {
                            countExportados++;
                        }

                    }
                    // Field streams are matched by exact Alias, the same way as logs. Each one is
                    // imported and its boundary exported under the current counter.
                    streams = new List<IRcdStream>();

                    // Boundaries of an item are exported after all of its logs, so their numbers
                    // follow that item's last log number.
                    foreach (IRcdStream stream in model.GetStreams(TargetStreamType.Field))
                    {
                        try
                        {
                            if (stream.Alias == lsbPexportar.Items[j].ToString())
                            {
                                streams.Add(stream);
                            }
                        }
                        catch
                        {

                        }
                    }

                    foreach (IRcdStream iterator_0 in streams)
                    {
                        // The cast is outside the try, so a field stream that does not implement
                        // IFieldImportExportStream throws InvalidCastException here.
                        RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldImportExportStream logStream2 = (RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldImportExportStream)iterator_0;
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // Import has to come first because PercorreBoundary reads the imported
                        // data. Any failure in either call skips the field silently and leaves the
                        // counter where it was.
                        try
                        {
                            ((IImport)logStream2).Import();
                            PercorreBoundary(logStream2, countExportados, worker, e);
                            countExportados++;
                        }
                        catch
                        {

                        }
                    }

                    // With ckbFlags unchecked, the item ends after its boundaries and
                    // countExportados carries straight on into the next item's logs.
                    if (ckbFlags.Checked == true)
                    {

                        // Flag files take their own counter, started at the current export number,
                        // so their numbering continues after the logs and boundaries of this item.
                        int countFlags = countExportados;

                        streams = new List<IRcdStream>();

                        foreach (IRcdStream stream in model.GetStreams(TargetStreamType.Flag))
                        {
                            try
                            {
                                if (stream.Alias == lsbPexportar.Items[j].ToString())
                                {
                                    streams.Add(stream);
                                }
                            }
                            catch
                            {

                            }
                        }


                        // The bar is resized to the flag count but not reset, so its value carries
                        // over from the earlier steps.
                        pbrImport.Invoke(new Action(delegate
                        {
                            pbrImport.Minimum = 0;
                            pbrImport.Maximum = streams.Count;
                        }));

                        foreach (var item in streams)
                        {

                            // As with fields, this cast runs outside the try, so a flag stream
                            // that does not implement IFieldFlagStream throws here.
                            RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldFlagStream logStream2 = (RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldFlagStream)item;
                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return;
                            }

                            try
                            {
                                ((IImport)logStream2).Import();
                                // PercorreFlags receives countFlags, and both counters then
                                // advance together. After the loop they are equal again, and a
                                // flag that throws leaves both unchanged.
                                PercorreFlags(logStream2, countFlags, worker, e);
                                countExportados++;
                                countFlags++;
                            }
                            catch
                            {

                            }

                            pbrImport.Invoke(new Action(delegate
                            {
                                // The bar steps after every flag, including those whose import or
                                // export failed.
                                pbrImport.Increment(1);
                                pbrImport.Refresh();
                                // Percentage shown over the bar. With a maximum of 4 and a value
                                // of 1 it gives 25. Format "#" prints nothing for 0, so the first
                                // step can show "()" with no number.
                                double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                                // The label is painted with CreateGraphics right after Refresh, so
                                // it sits on top of the freshly drawn bar until the next repaint
                                // erases it. With two items in total, a flag step of the first
                                // item reads "Item 1/2 - " followed by the translated text and the
                                // percentage.
                                pbrImport.CreateGraphics().DrawString("Item " + (j + 1).ToString() + "/" + total.ToString() + " - " + I18n.TXT("@JD_IMP_pbrImport_FLAGS") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 150, pbrImport.Height / 2 - 8));
                            }));
                        }
                    }
                }


                // RETORNO.TXT is written only when at least one log was exported. Otherwise the
                // source radio just used is disabled and another is selected, so that the next
                // attempt reads the card as a different source.
                if (exportou)
                {
                    // The file is overwritten, never appended. The codes are: 0 when every log had
                    // no points; 1 when ckbElev is unchecked; 2 when ckbElev is checked without
                    // ckbSurface; 3 when both are checked. When only some logs lacked points, a
                    // warning is shown and nothing is written to it.
                    StreamWriter w = new StreamWriter(_dirDados + "\\RETORNO.TXT", false);

                    // The corrupt-log warning is only shown; it does not change which code goes
                    // into RETORNO.TXT.
                    if (QtCorrompidos > 0)
                    {
                        MessageBox.Show(I18n.TXT("@JD_IMP_Erro_1") + "!", I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }

                    if (QtSemPontos > 0)
                    {
                        // When every matched log lacked points, code 0 is written and the
                        // application exits at once, skipping the merge below.
                        if (QTLOG == QtSemPontos)
                        {
                            MessageBox.Show(I18n.TXT("@JD_IMP_Erro_2"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);

                            w.WriteLine("0");
                            w.Close();

                            Application.Exit();
                            return;
                        }
                        else
                        {
                            // With QtSemPontos above zero and below QTLOG, the message starts with
                            // the count of empty logs; for 2 empty logs out of 5 it reads "2 "
                            // followed by the translated text.
                            if (QTLOG > QtSemPontos)
                            {
                                MessageBox.Show(QtSemPontos + " " + I18n.TXT("@JD_IMP_Erro_3"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            }
                        }
                    }
                    else
                    {
                        if (ckbElev.Checked)
                        {
                            if (ckbSurface.Checked)
                            {
                                w.WriteLine("3");
                            }
                            else
                            {
                                w.WriteLine("2");
                            }
                        }
                        else
                        {
                            w.WriteLine("1");
                        }
                    }
                    // Closing the writer flushes the code to disk; the all-empty path closes it
                    // earlier, just before Application.Exit.
                    w.Close();
                }
                else
                {
                    // Nothing was exported. Where logs were found, the run ends here, without the
                    // merge or the exit, so that they can be imported again from the source
                    // selected below; without logs, the boundaries and flags are merged below.
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_4") + ".");

                    if (rdbGS.Checked)
                    {
                        rdbGS.Enabled = false;
                        rdbTrator.Checked = true;
                    }
                    else if (rdbTrator.Checked)
                    {
                        // rdbTrator and rdbImp both fall back to rdbGS, while rdbGS falls back to
                        // rdbTrator, so the next run reads the card as a source other than the one
                        // just tried.
                        rdbTrator.Enabled = false;
                        rdbGS.Checked = true;
                    }
                    else if (rdbImp.Checked)
                    {
                        rdbImp.Enabled = false;
                        rdbGS.Checked = true;
                    }

                    pbrImport.Invoke(new Action(delegate
                    {
                        // The bar is emptied through Invoke before this mode either returns or
                        // goes on to the merge.
                        pbrImport.Value = 0;
                    }));
                    if (QTLOG > 0)
                    {
                        // The files written so far are cleared, as on start, so that the next
                        // import does not merge them twice.
                        LimpaDir("TUDO");
                        return;
                    }
                }


                // The directory is listed once, after all helpers have written their per-item
                // files. Both merge loops below work from this same list.
                string[] files = Directory.GetFiles(_dirDados);

                // Merged line or point output with Z values. Its columns must carry the same I18n
                // names the helpers wrote, because rows are copied by column name.
                FeatureSet arq = new FeatureSet(rdbPonto.Checked ? FeatureType.Point : FeatureType.Line);

                // Set before the first AddFeature, so every copied feature lands in a set that is
                // already Z-typed.
                arq.CoordinateType = CoordinateType.Z;

                // Only point exports carry attributes. Elevation is always present; the other
                // columns are added only for the full profile and must match what PercorreLog
                // wrote in that mode.
                if (rdbPonto.Checked)
                {
                    arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Elevacao"), typeof(double)));
                    if (perCompl)
                    {
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Direcao"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Delta"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Erro_HGPS"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Erro_VGPS"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Tipo_Sinal"), typeof(string)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Hora"), typeof(string)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Umid_Ar"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Temp_Ar"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Vel_Vento"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Temp_Solo"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Dir_Vento"), typeof(string)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Clima"), typeof(string)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Umid_Solo"), typeof(string)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Vel_Veic"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Consumo"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Umid_Col"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Peso_Umido"), typeof(double)));
                        arq.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Rendimento"), typeof(double)));
                    }
                }

                // The bar counts directory entries, not features, so it reaches its maximum after
                // the last listed file, whether or not that file was a shape file.
                pbrImport.Invoke(new Action(delegate
                {
                    pbrImport.Minimum = 0;
                    pbrImport.Maximum = files.Count();
                }));

                foreach (string file in files)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // Boundary files, whose names contain "CONTORNO", are left out because they
                    // are merged separately as polygons.
                    if (file.EndsWith(".shp") & !file.Contains("CONTORNO"))
                    {
                        FeatureSet a = new FeatureSet(arq.FeatureType);

                        try
                        {
                            // A file that cannot be opened, or a feature whose copy throws, ends
                            // the work on that file through the empty catch; features already
                            // added from it stay in arq.
                            IFeatureSet fs = FeatureSet.Open(file);
                            foreach (DotSpatial.Data.Feature f in fs.Features)
                            {
                                if (worker.CancellationPending)
                                {
                                    e.Cancel = true;
                                    return;
                                }

                                // AddFeature appends, so the new feature is always the last one.
                                // Its row is filled from the source feature's row between
                                // BeginEdit and EndEdit.
                                arq.AddFeature(f);
                                // Outside point mode arq has no attribute columns, so only
                                // geometry is copied and the translated column names are never
                                // looked up.
                                if (rdbPonto.Checked)
                                {
                                    arq.Features[arq.Features.Count - 1].DataRow.BeginEdit();
                                    arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Elevacao")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Elevacao")];
                                    if (perCompl)
                                    {
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Direcao")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Direcao")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Delta")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Delta")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Erro_HGPS")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Erro_HGPS")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Erro_VGPS")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Erro_VGPS")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Tipo_Sinal")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Tipo_Sinal")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Hora")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Hora")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Ar")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Ar")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Temp_Ar")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Temp_Ar")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Vel_Vento")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Vel_Vento")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Temp_Solo")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Temp_Solo")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Dir_Vento")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Dir_Vento")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Clima")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Clima")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Solo")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Solo")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Vel_Veic")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Vel_Veic")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Consumo")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Consumo")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Col")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Col")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Peso_Umido")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Peso_Umido")];
                                        arq.Features[arq.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Rendimento")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Rendimento")];
                                    }
                                    // EndEdit commits the copied values. If a named column is
                                    // missing in the source row, the indexer throws before this
                                    // call and the catch abandons the file.
                                    arq.Features[arq.Features.Count - 1].DataRow.EndEdit();
                                }
                            }
                        }
                        catch (Exception ex)
                        {

                        }

                    }
                    // The step runs for every listed entry, including the boundary files and
                    // non-shape files skipped by the test above.
                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                        double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                        pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LINHAS") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 145, pbrImport.Height / 2 - 8));
                    }));
                }


                // Merged polygon layer for field boundaries. It has the six boundary attribute
                // columns the boundary helpers write.
                FeatureSet limites = new FeatureSet(FeatureType.Polygon);

                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TIPO"), typeof(string)));
                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_NOME"), typeof(string)));
                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_PASSAVEL"), typeof(string)));

                pbrImport.Invoke(new Action(delegate
                {
                    pbrImport.Minimum = 0;
                    pbrImport.Maximum = files.Count();
                }));

                // The same listing is walked again for the boundary merge, so files written after
                // the listing are not seen.
                foreach (string file in files)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // Every shape file whose name lacks "Transfer" is merged here, including the
                    // boundary files excluded above.
                    if (file.EndsWith(".shp") & !file.Contains("Transfer"))
                    {
                        FeatureSet a = new FeatureSet(limites.FeatureType);

                        try
                        {
                            // A source file lacking any of the six boundary columns throws at its
                            // first copy. By then AddFeature has already appended that feature,
                            // and the catch moves on to the next file.
                            IFeatureSet fs = FeatureSet.Open(file);
                            foreach (DotSpatial.Data.Feature f in fs.Features)
                            {
                                if (worker.CancellationPending)
                                {
                                    e.Cancel = true;
                                    return;
                                }

                                limites.AddFeature(f);

                                limites.Features[limites.Features.Count - 1].DataRow.BeginEdit();

                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")];
                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")];
                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")];
                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")];
                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_NOME")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_NOME")];
                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")];

                                limites.Features[limites.Features.Count - 1].DataRow.EndEdit();
                            }
                        }
                        catch (Exception ex)
                        {

                        }

                    }
                    // As in the first pass, the bar steps once per listed entry.
                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                        double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                        pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LIMITES") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                    }));
                }


                // The LTRANSFER.TXT append, both saves and the cleanup share one try. The first
                // failure skips everything after it in the block and is shown in a message box.
                try
                {
                    // LTRANSFER.TXT is opened for append, so each run adds another "1" line to it.
                    string tmpPYLog = @"" + _dirDados + "\\LTRANSFER.TXT";

                    StreamWriter ws = new StreamWriter(tmpPYLog, true);

                    ws.WriteLine("1");
                    ws.Close();

                    // Each merged file is saved only when it has features, so an empty result
                    // leaves no UNICO file behind. WGS 1984 is set as the projection before
                    // saving.
                    if (limites.Features.Count > 0)
                    {
                        limites.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                        limites.SaveAs(@"" + _dirDados + @"\UNICO - LIM.shp", false);
                        // SalvaLista is called with the path of each saved merged file.
                        SalvaLista(@"" + _dirDados + @"\UNICO - LIM.shp");
                    }

                    // The boundary layer is saved and listed before this one, so SalvaLista
                    // receives the boundary path first when both layers exist.
                    if (arq.Features.Count > 0)
                    {
                        arq.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                        arq.SaveAs(@"" + _dirDados + @"\UNICO.shp", false);
                        SalvaLista(@"" + _dirDados + @"\UNICO.shp");
                    }

                    // The per-item transfer files are removed only after the merged files are
                    // saved, because the merge reads from them.
                    LimpaDir("Transfers");

                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.ToString());
                }
                // The sound marks the end of log mode. Unlike the other modes, this one does not
                // re-enable btnImport or btnSair before reaching Application.Exit.
                SystemSounds.Exclamation.Play();

            }
            else if (rdbSWM.Checked)
            {
                // Surface-water mode numbers survey exports and boundary exports with one shared
                // counter starting at 1.
                int countExportados = 1;

                string logFile = txtCaminho.Text;

                // Declared dynamic because GS3 and GS2 factories are different types. Only the GS3
                // factory has a profile to select.
                dynamic factory = null;

                // rdbGS3 selects the GS3 factory and a profile; any other state uses the GS2
                // factory without a profile.
                if (rdbGS3.Checked)
                {
                    factory = GS3ModelFactory.Create(logFile, _hostID);

                    cbxPerfil.Invoke(new Action(delegate
                    {
                        // factory is captured by the delegate, and because it is dynamic,
                        // SelectProfile is bound at run time on the UI thread.
                        factory.SelectProfile(cbxPerfil.SelectedItem.ToString());
                    }));
                }
                else
                {
                    factory = GS2ModelFactory.Create(logFile, _hostID);
                }

                // The dynamic result of CreateCardModel is converted to RcdCardModel at run time;
                // a factory returning another type would throw here.
                RcdCardModel model = factory.CreateCardModel();

                pbrImport.Invoke(new Action(delegate
                {
                    pbrImport.Minimum = 0;
                    // The bar maximum is three steps per survey stream plus two. For example, 4
                    // streams give 14. QTLOG takes that same figure for the empty-result check at
                    // the end.
                    pbrImport.Maximum = model.GetStreams(TargetStreamType.SurfaceWater).Count() * 3 + 2;
                    // QTLOG here is the form member rather than the local of log mode, so the
                    // value set here is the one the summary below compares.
                    QTLOG = pbrImport.Maximum;
                }));


                foreach (var item in model.GetStreams(TargetStreamType.SurfaceWater))
                {
                    // The cast runs before the cancellation check and outside any try.
                    RallaRia.VALVIDEX.Models.RCD.Spatial.ISurfaceWaterManagementStream logStream = (RallaRia.VALVIDEX.Models.RCD.Spatial.ISurfaceWaterManagementStream)item;


                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // Each survey stream is compared with every list item, and the bar advances
                    // once per comparison whether or not it matched.
                    for (int j = 0; j < lsbPexportar.Items.Count; j++)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }
                        // The part of the Alias from the first "/" onward, slash included, must
                        // equal the item text. An Alias without "/" makes Substring(-1) throw, and
                        // nothing here catches that.
                        if (logStream.Alias.Substring(logStream.Alias.IndexOf("/")) == lsbPexportar.Items[j].ToString())
                        {
                            // Only Import and PercorreSurvey sit inside the try; the status reset
                            // and the counter step run whether or not they threw.
                            try
                            {
                                logStream.Import();
                                // Import and export failures are swallowed, but the survey still
                                // takes an export number.
                                PercorreSurvey(logStream, countExportados, worker, e);
                            }
                            catch
                            {

                            }
                            lblStatus.Text = "";
                            countExportados++;
                        }
                        // The bar steps once per survey stream per item. For example, 4 streams
                        // and 3 items give 12 steps against a maximum of 4 × 3 + 2 = 14, so the
                        // pass ends at about 86%.
                        pbrImport.Invoke(new Action(delegate
                        {
                            pbrImport.Increment(1);
                            pbrImport.Refresh();
                            double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_SWM") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 110, pbrImport.Height / 2 - 8));
                        }));
                    }
                }

                // The bar is resized to the field count, yet it steps once per field per item. For
                // example, 2 fields and 3 items make 6 steps against a maximum of 2, and Increment
                // stops at the maximum.
                pbrImport.Invoke(new Action(delegate
                {
                    pbrImport.Minimum = 0;
                    pbrImport.Maximum = model.GetStreams(TargetStreamType.Field).Count();
                }));

                foreach (var item in model.GetStreams(TargetStreamType.Field))
                {
                    RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldImportExportStream logStream = (RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldImportExportStream)item;


                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // Every item is tested against the field, so a field whose alias contains the
                    // prefixes of two items is imported and exported twice, under two numbers.
                    for (int j = 0; j < lsbPexportar.Items.Count; j++)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }
                        // A field is taken when its Alias contains the item text up to the item's
                        // last "/". An item without "/" throws on Substring(0, -1).
                        if (logStream.Alias.Contains(lsbPexportar.Items[j].ToString().Substring(0, lsbPexportar.Items[j].ToString().LastIndexOf("/"))))
                        {
                            try
                            {
                                logStream.Import();
                                // Boundary numbers continue from the last survey number because
                                // both use countExportados.
                                PercorreBoundary_SWM(logStream, countExportados, worker, e);
                            }
                            catch
                            {

                            }

                            // The counter steps even when Import or PercorreBoundary_SWM threw.
                            countExportados++;
                        }
                        pbrImport.Invoke(new Action(delegate
                        {
                            pbrImport.Increment(1);
                            pbrImport.Refresh();
                            double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_Verificando") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 150, pbrImport.Height / 2 - 8));
                        }));
                    }
                }

                // Unlike the log branch, RETORNO.TXT is written here whether or not anything was
                // exported.
                StreamWriter w = new StreamWriter(_dirDados + "\\RETORNO.TXT", false);

                // QtCorrompidos only triggers a warning here, and nothing in this mode adds to it
                // directly.
                if (QtCorrompidos > 0)
                {
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_1"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }

                if (QtSemPontos > 0)
                {
                    // This exit path requires QtSemPontos to equal the QTLOG figure set at the
                    // start of this mode.
                    if (QTLOG == QtSemPontos)
                    {
                        MessageBox.Show(I18n.TXT("@JD_IMP_Erro_2"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        w.WriteLine("0");
                        w.Close();
                        Application.Exit();
                        return;
                    }
                    else
                    {
                        if (QTLOG > QtSemPontos)
                        {
                            MessageBox.Show(QtSemPontos + " " + I18n.TXT("@JD_IMP_Erro_3"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                    }
                }
                else
                {
                    if (ckbElev.Checked)
                    {
                        if (ckbSurface.Checked)
                        {
                            w.WriteLine("3");
                        }
                        else
                        {
                            w.WriteLine("2");
                        }
                    }
                    else
                    {
                        w.WriteLine("1");
                    }
                    w.Close();
                }

                // The listing is taken after RETORNO.TXT is written, so the status code does not
                // depend on the merge that follows.
                string[] files = Directory.GetFiles(_dirDados);
                {
                    // Merged survey points with Z, carrying elevation and the three owner columns
                    // written by PercorreSurvey and PercorreBoundary_SWM.
                    FeatureSet limites = new FeatureSet(FeatureType.Point);

                    limites.CoordinateType = CoordinateType.Z;

                    // A source file must carry all four columns under the same translated names. A
                    // missing column throws on its first feature, and the failure is reported by
                    // the message box below.
                    limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Elevacao"), typeof(double)));
                    limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                    limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                    limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));

                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = files.Count();
                    }));

                    // The bar counts listed entries and steps for each one, whether or not it is
                    // merged.
                    foreach (string file in files)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        if (file.EndsWith(".shp") && !file.Contains("CONTORNO"))
                        {
                            FeatureSet a = new FeatureSet(limites.FeatureType);
                            try
                            {
                                // Each shape file not named with CONTORNO is opened, and all its
                                // features are appended with their four attributes.
                                IFeatureSet fs = FeatureSet.Open(file);
                                foreach (DotSpatial.Data.Feature f in fs.Features)
                                {
                                    if (worker.CancellationPending)
                                    {
                                        e.Cancel = true;
                                        return;
                                    }

                                    limites.AddFeature(f);

                                    limites.Features[limites.Features.Count - 1].DataRow.BeginEdit();
                                    limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_Elevacao")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_Elevacao")];
                                    limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")];
                                    limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")];
                                    limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")];

                                    limites.Features[limites.Features.Count - 1].DataRow.EndEdit();
                                }
                            }
                            catch (Exception ex)
                            {
                                // In this branch, a file that fails to merge is reported in a
                                // message box instead of being skipped silently.
                                MessageBox.Show(ex.ToString());
                            }

                        }
                        pbrImport.Invoke(new Action(delegate
                        {
                            pbrImport.Increment(1);
                            pbrImport.Refresh();
                            double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LINHAS") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 145, pbrImport.Height / 2 - 8));
                        }));
                    }

                    // A second layer, made of polygons, collects boundary features with the six
                    // boundary columns.
                    FeatureSet limitesContorno = new FeatureSet(FeatureType.Polygon);

                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TIPO"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_NOME"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_PASSAVEL"), typeof(string)));

                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = files.Count();
                    }));

                    foreach (string file in files)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // Every shape file whose name lacks Transfer is opened here; boundary
                        // files pass, and so does any other shape file in the directory.
                        if (file.EndsWith(".shp") && !file.Contains("Transfer"))
                        {
                            FeatureSet a = new FeatureSet(limitesContorno.FeatureType);

                            try
                            {
                                IFeatureSet fs = FeatureSet.Open(file);
                                foreach (DotSpatial.Data.Feature f in fs.Features)
                                {
                                    if (worker.CancellationPending)
                                    {
                                        e.Cancel = true;
                                        return;
                                    }

                                    limitesContorno.AddFeature(f);

                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow.BeginEdit();

                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_NOME")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_NOME")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")];

                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow.EndEdit();
                                }
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(ex.ToString());
                            }
                        }


                        pbrImport.Invoke(new Action(delegate
                        {
                            pbrImport.Increment(1);
                            pbrImport.Refresh();
                            double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LIMITES") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                        }));
                    }

                    // As in log mode, the append, the two saves and LimpaDir share one try, and
                    // the first failure skips the rest.
                    try
                    {
                        string tmpPYLog = @"" + _dirDados + "\\LTRANSFER.TXT";

                        StreamWriter ws = new StreamWriter(tmpPYLog, true);

                        ws.WriteLine("1");
                        ws.Close();

                        // Boundaries are saved and passed to SalvaLista before the point layer,
                        // the same order as in log mode.
                        if (limitesContorno.Features.Count > 0)
                        {
                            limitesContorno.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                            limitesContorno.SaveAs(@"" + _dirDados + @"\UNICO - LIM.shp", false);
                            SalvaLista(@"" + _dirDados + @"\UNICO - LIM.shp");
                        }

                        if (limites.Features.Count > 0)
                        {
                            limites.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                            limites.SaveAs(@"" + _dirDados + @"\UNICO.shp", false);
                            SalvaLista(@"" + _dirDados + @"\UNICO.shp");
                        }
                        LimpaDir("Transfers");
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.ToString());
                    }

                    // The import and exit buttons are enabled again through Invoke because they
                    // belong to the UI thread.
                    btnImport.Invoke(new Action(delegate
                    {
                        btnImport.Enabled = true;
                    }));

                    btnSair.Invoke(new Action(delegate
                    {
                        btnSair.Enabled = true;
                    }));

                    // After the buttons are enabled again, the sound plays and control falls
                    // through to Application.Exit.
                    SystemSounds.Exclamation.Play();

                }
            }
            else if (rdbCTL.Checked)
            {
                // directoryCount numbers the output per list item, not per stream. It advances
                // after every item even when nothing was exported.
                int directoryCount = 1;
                // ok is declared for the whole mode and never reset per item, so an item whose
                // streams all throw in Import keeps the previous item's result for the break test.
                bool ok = false;

                string logFile = txtCaminho.Text;

                // Curve mode always uses the GS3 factory with a selected profile.
                GS3ModelFactory factory = GS3ModelFactory.Create(logFile, _hostID);

                cbxPerfil.Invoke(new Action(delegate
                {
                    factory.SelectProfile(cbxPerfil.SelectedItem.ToString());
                }));

                var model = factory.CreateCardModel();

                // total feeds only the "Item j/total" label.
                int total = lsbPexportar.Items.Count;

                pbrImport.Invoke(new Action(delegate
                {
                    pbrImport.Minimum = 0;
                    // The bar takes one step per item, after that item's streams are done.
                    pbrImport.Maximum = lsbPexportar.Items.Count;
                }));

                for (int j = 0; j < lsbPexportar.Items.Count; j++)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    List<IRcdStream> streams = new List<IRcdStream>();

                    // Field streams are scanned afresh for each item.
                    foreach (var stream in model.GetStreams(TargetStreamType.Field))
                    {
                        try
                        {
                            // A field belongs to the item when its Alias, up to the last "/",
                            // equals the item text. An Alias without "/" throws and is skipped by
                            // the catch.
                            if (stream.Alias.Substring(0, stream.Alias.LastIndexOf("/")) == lsbPexportar.Items[j].ToString())
                            {
                                streams.Add(stream);
                            }
                        }
                        catch
                        {

                        }
                    }

                    foreach (var item in streams)
                    {
                        // The cast sits outside any try, so a field stream lacking
                        // IFieldImportExportStream throws here.
                        RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldImportExportStream logStream = (RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldImportExportStream)item;

                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }


                        try
                        {
                            logStream.Import();
                            // ok holds the result of the last PercorreCTL call. If Import or
                            // PercorreCTL throws, ok keeps its earlier value.
                            ok = PercorreCTL(logStream, directoryCount, worker, e);
                        }
                        catch
                        {

                        }

                        lblStatus.Text = "";

                        // The boundary is exported even when the curve export failed. This call
                        // sits outside the try, so its exceptions end the worker.
                        PercorreBoundary(logStream, directoryCount, worker, e);

                        // The first failed stream stops the remaining streams of this item, but
                        // the loop still moves on to the next item.
                        if (!ok)
                        {
                            break;
                        }
                    }
                    directoryCount++;
                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                        double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                        // With four items, the second step reads "Item 2/4" and 50%, from (100 /
                        // 4) × 2.
                        pbrImport.CreateGraphics().DrawString("Item " + (j + 1).ToString() + "/" + total.ToString() + " - " + I18n.TXT("@JD_IMP_pbrImport_CURVAS") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 100, pbrImport.Height / 2 - 8));
                    }));
                }

                // RETORNO.TXT is opened without append, which replaces any earlier code.
                StreamWriter w = new StreamWriter(_dirDados + "\\RETORNO.TXT", false);

                if (QtCorrompidos > 0)
                {
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_1") + "!", I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }

                // QTLOG is not assigned in this mode, so the comparison uses whatever value the
                // member already holds.
                if (QtSemPontos > 0)
                {
                    if (QTLOG == QtSemPontos)
                    {
                        MessageBox.Show(I18n.TXT("@JD_IMP_Erro_2") + "!", I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);

                        w.WriteLine("0");
                        w.Close();

                        Application.Exit();
                        return;
                    }
                    else
                    {
                        if (QTLOG > QtSemPontos)
                        {
                            MessageBox.Show(QtSemPontos + " " + I18n.TXT("@JD_IMP_Erro_3"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                    }
                }
                else
                {
                    if (ckbElev.Checked)
                    {
                        if (ckbSurface.Checked)
                        {
                            w.WriteLine("3");
                        }
                        else
                        {
                            w.WriteLine("2");
                        }
                    }
                    else
                    {
                        w.WriteLine("1");
                    }
                    w.Close();
                }


                string[] files;

                // Only files named "Transfer*.shp" are merged into the point layer. The name check
                // inside the loop is therefore always met apart from the "CONTORNO" exclusion.
                files = Directory.GetFiles(_dirDados, "Transfer*.shp");

                // Curve output is merged as Z points with the three owner columns.
                FeatureSet limites = new FeatureSet(FeatureType.Line);

                // The merged curve layer is a line set with Z coordinates and three owner columns.
                limites.CoordinateType = CoordinateType.Z;

                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                limites.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));

                // The maximum is the number of Transfer files, one step each.
                pbrImport.Invoke(new Action(delegate
                {
                    pbrImport.Minimum = 0;
                    pbrImport.Maximum = files.Count();
                }));

                foreach (string file in files)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    if (file.EndsWith(".shp") && !file.Contains("CONTORNO"))
                    {
                        FeatureSet a = new FeatureSet(limites.FeatureType);
                        try
                        {
                            // Here a file that fails to open or copy is reported in a message box,
                            // and the features already appended from it remain.
                            IFeatureSet fs = FeatureSet.Open(file);
                            foreach (DotSpatial.Data.Feature f in fs.Features)
                            {
                                if (worker.CancellationPending)
                                {
                                    e.Cancel = true;
                                    return;
                                }

                                limites.AddFeature(f);

                                limites.Features[limites.Features.Count - 1].DataRow.BeginEdit();
                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")];
                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")];
                                limites.Features[limites.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")];
                                limites.Features[limites.Features.Count - 1].DataRow.EndEdit();
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.ToString());
                        }

                    }

                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                        double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                        pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LINHAS") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 145, pbrImport.Height / 2 - 8));
                    }));
                }


                // A second listing, limited to boundary files, which feeds the polygon merge.
                files = Directory.GetFiles(_dirDados, "*CONTORNO*.shp");

                FeatureSet limitesContorno = new FeatureSet(FeatureType.Polygon);

                limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
                limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TIPO"), typeof(string)));
                limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_NOME"), typeof(string)));
                limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_PASSAVEL"), typeof(string)));

                pbrImport.Invoke(new Action(delegate
                {
                    pbrImport.Minimum = 0;
                    pbrImport.Maximum = files.Count();
                }));

                foreach (string file in files)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // Contains is case-sensitive while the search pattern is not, so a file with a
                    // lowercase "contorno" in its name is listed and counted on the bar but not
                    // merged. The EndsWith test also drops names such as .shpx, which a
                    // three-letter extension in a search pattern still matches.
                    if (file.EndsWith(".shp") & file.Contains("CONTORNO"))
                    {
                        FeatureSet a = new FeatureSet(limitesContorno.FeatureType);

                        try
                        {
                            IFeatureSet fs = FeatureSet.Open(file);
                            foreach (DotSpatial.Data.Feature f in fs.Features)
                            {
                                if (worker.CancellationPending)
                                {
                                    e.Cancel = true;
                                    return;
                                }

                                limitesContorno.AddFeature(f);

                                limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow.BeginEdit();

                                limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")];
                                limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")];
                                limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")];
                                limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")];
                                limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_NOME")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_NOME")];
                                limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")];

                                limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow.EndEdit();
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.ToString());
                        }
                    }
                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                        double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                        pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LIMITES") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                    }));
                }

                // The append, the two saves and LimpaDir share one try, as in the other modes.
                try
                {
                    string tmpPYLog = @"" + _dirDados + "\\LTRANSFER.TXT";

                    StreamWriter ws = new StreamWriter(tmpPYLog, true);

                    ws.WriteLine("1");
                    ws.Close();

                    if (limitesContorno.Features.Count > 0)
                    {
                        limitesContorno.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                        limitesContorno.SaveAs(@"" + _dirDados + @"\UNICO - LIM.shp", false);
                        SalvaLista(@"" + _dirDados + @"\UNICO - LIM.shp");
                    }

                    if (limites.Features.Count > 0)
                    {
                        limites.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                        limites.SaveAs(@"" + _dirDados + @"\UNICO.shp", false);
                        SalvaLista(@"" + _dirDados + @"\UNICO.shp");
                    }

                    // LimpaDir runs only when both saves above completed without throwing.
                    LimpaDir("Transfers");
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.ToString());
                }
                // The buttons are enabled through Invoke before the sound and the fall-through to
                // Application.Exit.
                btnImport.Invoke(new Action(delegate
                {
                    btnImport.Enabled = true;
                }));

                btnSair.Invoke(new Action(delegate
                {
                    btnSair.Enabled = true;
                }));

                SystemSounds.Exclamation.Play();
            }
            else if (rdbABLine.Checked)
            {
                // AB-line mode gathers the A and B points of the selected lines across all fields
                // and exports each matched line's field boundary. In line mode it then builds the
                // line file once, at the end.
                int countExportados = 1;

                string logFile = txtCaminho.Text;

                // This mode also always uses the GS3 factory with a selected profile.
                GS3ModelFactory factory = GS3ModelFactory.Create(logFile, _hostID);

                cbxPerfil.Invoke(new Action(delegate
                {
                    factory.SelectProfile(cbxPerfil.SelectedItem.ToString());
                }));

                var model = factory.CreateCardModel();

                // OK starts false and becomes true only when an AB line fails to read. After that
                // the branch returns at once, without writing RETORNO.TXT.
                bool OK = false;
                // The list is shared across every field and line and is passed whole to
                // CriaShapeLinha_AB, so its entries must stay in line order.
                List<Coordinate> listaSeguidores = new List<Coordinate>();
                // Gets one row per line, only in line mode, in the same order as the coordinates.
                List<List<string>> listaAtt = new List<List<string>>();
                // Each field stream is visited whether or not any of its lines is selected, and it
                // is imported before its lines are read.
                foreach (var item in model.GetStreams(TargetStreamType.Field))
                {
                    RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldImportExportStream stream = (RallaRia.VALVIDEX.Models.RCD.Spatial.IFieldImportExportStream)item;

                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // The bar maximum is reset to the list size for each field stream. Each
                    // matched line then advances it twice, once before and once after reading its
                    // points.
                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = lsbPexportar.Items.Count;
                    }));

                    // List items in this mode have the form "<field alias before last '/'> - <line
                    // name>". An Alias without "/" throws here outside any try.
                    string nomeTalhao = stream.Alias.Substring(0, stream.Alias.LastIndexOf("/"));

                    // A field that fails to import is skipped along with all of its AB lines.
                    try
                    {
                        stream.Import();
                    }
                    catch
                    {
                        continue;
                    }

                    // ABLines is read after Import, so only a field that imported without error
                    // has its lines walked.
                    foreach (var AB in stream.ABLines)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // For a field alias "X/Y" and a line named L1, the key is "X - L1", which
                        // must equal the list item text exactly.
                        string name = nomeTalhao + " - " + AB.Name.ToString();

                        // A list item that appears twice matches twice and adds the line's points
                        // and attributes twice.
                        for (int j = 0; j < lsbPexportar.Items.Count; j++)
                        {
                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return;
                            }

                            if (name == lsbPexportar.Items[j].ToString())
                            {
                                // This is the first of two bar steps for the line, taken before
                                // any of its values are read.
                                pbrImport.Invoke(new Action(delegate
                                {
                                    pbrImport.Increment(1);
                                    pbrImport.Refresh();
                                    double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                                    pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_Verificando") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 150, pbrImport.Height / 2 - 8));
                                }));
                                try
                                {
                                    // The console output repeats the line's values. Replace turns
                                    // decimal commas into dots, so each latitude and longitude
                                    // prints with a dot even under cultures that use a comma.
                                    Console.WriteLine("\nNome: " + AB.Name.ToString());
                                    Console.WriteLine("A LAT-LONG: " + AB.APoint.Latitude.ToString().Replace(",", ".") + "," + AB.APoint.Longitude.ToString().Replace(",", "."));
                                    Console.WriteLine("B LAT-LONG: " + AB.BPoint.Latitude.ToString().Replace(",", ".") + "," + AB.BPoint.Longitude.ToString().Replace(",", "."));
                                    Console.WriteLine("Heading: " + AB.Heading);
                                    Console.WriteLine("East: " + AB.EastShiftComponent.SourceValue.ToString());
                                    Console.WriteLine("North: " + AB.NorthShiftComponent.SourceValue.ToString());


                                    // Longitude becomes X and latitude Y for the coordinates built
                                    // below.
                                    double APointX = AB.APoint.Longitude;
                                    double APointY = AB.APoint.Latitude;
                                    double BPointX = AB.BPoint.Longitude;
                                    double BPointY = AB.BPoint.Latitude;

                                    // A line with any zero coordinate is not drawn and is counted
                                    // in QtSemPontos. Valid lines add their A and B points with Z
                                    // set to 1.
                                    if (APointX != 0.0 & APointY != 0.0 & BPointX != 0.0 & BPointY != 0.0)
                                    {
                                        listaSeguidores.Add(new Coordinate(APointX, APointY, 1));
                                        listaSeguidores.Add(new Coordinate(BPointX, BPointY, 1));
                                    }
                                    else
                                    {
                                        QtSemPontos += 1;
                                    }

                                    // The second step is taken only when reading the line
                                    // succeeded, so a failed line gets one step.
                                    pbrImport.Invoke(new Action(delegate
                                    {
                                        pbrImport.Increment(1);
                                        double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                                        pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LAB") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                                    }));

                                }
                                catch (Exception ex)
                                {
                                    OK = true;
                                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_LAB1") + ": \n\n" + ex.ToString());
                                }

                                // A line that reads without error but has a zero coordinate still
                                // reaches this point, and in line mode it gets its separator and
                                // attribute row like any other line.
                                if (!(OK))
                                {
                                    if (rdbLinha.Checked)
                                    {
                                        // In line mode a (1, 1, 999.9) coordinate is appended
                                        // after each line's points, and one listaAtt row (client,
                                        // farm, field, line name, heading) is added per line. The
                                        // coordinate list and the attribute list therefore advance
                                        // together for CriaShapeLinha_AB.
                                        listaSeguidores.Add(new Coordinate(1, 1, 999.9)); 
                                        List<string> daux = new List<string>();
                                        daux.Add(stream.Field.Farm.Client.Name);
                                        daux.Add(stream.Field.Farm.Name);
                                        daux.Add(stream.Field.Name);
                                        daux.Add(AB.Name);
                                        daux.Add(AB.Heading.TargetValue.ToString());
                                        listaAtt.Add(daux);
                                    }
                                }
                                else
                                {
                                    return;
                                }
                                lblStatus.Text = "";
                                try
                                {
                                    // The field boundary is exported once per matched line, so a
                                    // field with several selected lines writes its boundary
                                    // several times under different numbers.
                                    PercorreBoundary(stream, countExportados, worker, e);
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_LAB2") + ": \n\n" + ex.ToString());
                                }
                                // The counter steps once per matched line, after the boundary
                                // attempt, so CriaShapeLinha_AB receives the number after the last
                                // boundary.
                                countExportados++;
                            }
                        }
                    }
                }

                // Every path that sets OK returns, so OK is always false here and the shape build
                // is always attempted.
                if (!(OK))
                {
                    try
                    {
                        if (rdbLinha.Checked)
                        {
                            // Lines are built only in line mode. Point and polygon modes produce
                            // no AB output.
                            CriaShapeLinha_AB(countExportados, listaAtt, listaSeguidores, worker, e);
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(I18n.TXT("@JD_IMP_Erro_LAB3") + ": \n\n" + ex.ToString());
                    }
                }

                // RETORNO.TXT is replaced here after the shape build; by now QtSemPontos includes
                // the lines skipped for zero coordinates.
                StreamWriter w = new StreamWriter(_dirDados + "\\RETORNO.TXT", false);

                if (QtCorrompidos > 0)
                {
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_1") + "!", I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }

                if (QtSemPontos > 0)
                {
                    // QTLOG is not set in this mode, so the all-empty exit depends on the value
                    // the member already holds.
                    if (QTLOG == QtSemPontos)
                    {
                        MessageBox.Show(I18n.TXT("@JD_IMP_Erro_2") + "!", I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);

                        w.WriteLine("0");
                        w.Close();

                        Application.Exit();
                        return;
                    }
                    else
                    {
                        if (QTLOG > QtSemPontos)
                        {
                            MessageBox.Show(QtSemPontos + " " + I18n.TXT("@JD_IMP_Erro_3"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                    }
                }
                else
                {
                    if (ckbElev.Checked)
                    {
                        if (ckbSurface.Checked)
                        {
                            w.WriteLine("3");
                        }
                        else
                        {
                            w.WriteLine("2");
                        }
                    }
                    else
                    {
                        w.WriteLine("1");
                    }
                    w.Close();
                }


                // Only boundary files are merged in this branch. The line file is not rebuilt from
                // the directory.
                string[] files = Directory.GetFiles(_dirDados);
                {

                    // Boundary files are merged into one polygon layer with six columns.
                    FeatureSet limitesContorno = new FeatureSet(FeatureType.Polygon);

                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TIPO"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_NOME"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_PASSAVEL"), typeof(string)));

                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = files.Count();
                    }));

                    foreach (string file in files)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // Only names containing CONTORNO pass, but the bar still steps for the
                        // other entries.
                        if (file.EndsWith(".shp") & file.Contains("CONTORNO"))
                        {
                            FeatureSet a = new FeatureSet(limitesContorno.FeatureType);

                            try
                            {
                                IFeatureSet fs = FeatureSet.Open(file);
                                foreach (DotSpatial.Data.Feature f in fs.Features)
                                {
                                    if (worker.CancellationPending)
                                    {
                                        e.Cancel = true;
                                        return;
                                    }

                                    limitesContorno.AddFeature(f);
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow.BeginEdit();
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_NOME")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_NOME")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")];

                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow.EndEdit();
                                }
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(ex.ToString());
                            }

                        }

                        pbrImport.Invoke(new Action(delegate
                        {
                            pbrImport.Increment(1);
                            pbrImport.Refresh();
                            double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LIMITES") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                        }));
                    }

                    // The append, the boundary save, the listing and the cleanup share one try; a
                    // failure skips the rest and shows a message.
                    try
                    {
                        string tmpPYLog = @"" + _dirDados + "\\LTRANSFER.TXT";

                        StreamWriter ws = new StreamWriter(tmpPYLog, true);

                        ws.WriteLine("1");
                        ws.Close();

                        if (limitesContorno.Features.Count > 0)
                        {
                            limitesContorno.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                            limitesContorno.SaveAs(@"" + _dirDados + @"\UNICO - LIM.shp", false);
                            SalvaLista(@"" + _dirDados + @"\UNICO - LIM.shp");
                        }

                        // "UNICO.shp" is passed to SalvaLista when no line failed to read, without
                        // this branch saving it.
                        if (!(OK))
                        {
                            SalvaLista(@"" + _dirDados + @"\UNICO.shp");
                        }

                        LimpaDir("Transfers");
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.ToString());
                    }

                    // The buttons are enabled again through Invoke, then the sound plays and
                    // control reaches Application.Exit.
                    btnImport.Invoke(new Action(delegate
                    {
                        btnImport.Enabled = true;
                    }));

                    btnSair.Invoke(new Action(delegate
                    {
                        btnSair.Enabled = true;
                    }));

                    SystemSounds.Exclamation.Play();
                }
            }
            else if (rdbABCurve.Checked)
            {
                // AB-curve mode reads each selected curve's points and builds a point or line file
                // from them at the end. It then exports boundaries only for fields that own an
                // exported curve and merges those boundaries.
                int countExportados = 1;

                string logFile = txtCaminho.Text;

                // This mode also always uses the GS3 factory with a selected profile.
                GS3ModelFactory factory = GS3ModelFactory.Create(logFile, _hostID);

                cbxPerfil.Invoke(new Action(delegate
                {
                    factory.SelectProfile(cbxPerfil.SelectedItem.ToString());
                }));

                var model = factory.CreateCardModel();

                // As in AB-line mode, OK turns true only when a curve fails to read, and the mode
                // then returns at once.
                bool OK = false;
                List<Coordinate> listaSeguidores = new List<Coordinate>();
                // listaCurvas holds every point of every exported curve end to end, with no
                // separator between curves, and it feeds the line file.
                List<Coordinate> listaCurvas = new List<Coordinate>();
                // Gets one row per exported curve in line mode; a curve skipped because its
                // spatial layer failed gets no row.
                List<List<string>> listaAtt = new List<List<string>>();
                // listaUNICO collects the field ids of the exported curves. Later only boundaries
                // whose FieldID appears in it are exported.
                List<string> listaUNICO = new List<string>();
                // Curves come from ABCurve streams, while the boundaries exported later come from
                // Field streams.
                foreach (var item in model.GetStreams(TargetStreamType.ABCurve))
                {
                    IFieldABCurveStream stream = (IFieldABCurveStream)item;

                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // The maximum is reset to the list size for each stream, but each curve read
                    // below resizes it to its own shape count.
                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = lsbPexportar.Items.Count;
                    }));

                    // List items have the form "<curve stream alias before last '/'> - <curve
                    // name>".
                    string nomeTalhao = stream.Alias.Substring(0, stream.Alias.LastIndexOf("/"));

                    try
                    {
                        stream.Import();
                    }
                    catch
                    {
                        continue;
                    }

                    foreach (var curve in stream.ABCurves)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // For an alias "X/Y" and a curve named C1, the key is "X - C1".
                        string nome = nomeTalhao + " - " + curve.Name.ToString();
                        for (int j = 0; j < lsbPexportar.Items.Count; j++)
                        {
                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return;
                            }

                            // A list item listed twice exports the curve twice and adds its points
                            // twice.
                            if (nome == lsbPexportar.Items[j].ToString())
                            {
                                pbrImport.Invoke(new Action(delegate
                                {
                                    pbrImport.Increment(1);
                                    pbrImport.Refresh();
                                    double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                                    pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_Verificando") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 150, pbrImport.Height / 2 - 8));
                                }));
                                try
                                {
                                    // The field id is recorded before the points are read, so a
                                    // curve whose spatial layer then fails still marks its field
                                    // for boundary export.
                                    listaUNICO.Add(curve.FieldID.ToString());

                                    // The curve's points are stored relative to its A point. The A
                                    // point's latitude and longitude are added back below to get
                                    // absolute coordinates.
                                    double Plat = curve.APoint.Latitude.SourceValue;
                                    double Plon = curve.APoint.Longitude.SourceValue;
                                    try
                                    {
                                        // A curve whose spatial layer fails to load counts as
                                        // corrupt. The continue moves on to the next list item, so
                                        // that curve gets no attribute row.
                                        curve.ImportSpatialLayer();
                                    }
                                    catch
                                    {
                                        QtCorrompidos++;
                                        continue;
                                    }
                                    var a = curve.SpatialLayer;

                                    pbrImport.Invoke(new Action(delegate
                                    {
                                        pbrImport.Minimum = 0;
                                        // The bar is resized to this curve's shape count, so the
                                        // curve's progress replaces the item progress on the bar.
                                        pbrImport.Maximum = (int)curve.ShapeLayer.ShapeCount;
                                    }));

                                    // The points come from ShapeLayer, read after
                                    // ImportSpatialLayer has run.
                                    var layer = curve.ShapeLayer;

                                    int cont1 = 0;
                                    // The cursor is reset so that the walk starts at the first
                                    // shape.
                                    layer.ResetShapeCursor();
                                    while (layer.MoveToNextShape())
                                    {
                                        if (worker.CancellationPending)
                                        {
                                            e.Cancel = true;
                                            return;
                                        }

                                        // Only the current part of each shape is walked.
                                        var part = layer.CurrentShape.CurrentPart;
                                        part.ResetPointCursor();
                                        while (part.MoveToNextPoint())
                                        {
                                            if (worker.CancellationPending)
                                            {
                                                e.Cancel = true;
                                                return;
                                            }

                                            double PX = part.CurrentPoint.X.SourceValue;
                                            double PY = part.CurrentPoint.Y.SourceValue;

                                            // Slope is read for each point and stored as that
                                            // point's Z.
                                            double curveSlope = curve.Slope.Value;

                                            // Each point is echoed to the console with dots as
                                            // decimal separators.
                                            Console.WriteLine(PX.ToString().Replace(",", ".") + " " + PY.ToString().Replace(",", ".") + " " + curveSlope.ToString().Replace(",", "."));
                                            // Example: an A point at longitude -47.0 with an
                                            // offset X of 0.001 gives -46.999. Z carries the curve
                                            // slope, not an elevation.
                                            listaCurvas.Add(new Coordinate(PX + Plon, PY + Plat, curveSlope));
                                            // listaSeguidores holds the same points as
                                            // listaCurvas. It is the list used for point export.
                                            listaSeguidores.Add(new Coordinate(PX + Plon, PY + Plat, curveSlope));
                                            cont1 += 1;
                                        }
                                        // The bar takes one step per shape; for a curve of 4
                                        // shapes, the second step shows 50%.
                                        pbrImport.Invoke(new Action(delegate
                                        {
                                            pbrImport.Increment(1);
                                            double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_CAB") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                                        }));
                                    }
                                }
                                catch (Exception ex)
                                {
                                    OK = true;
                                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_CAB1") + ": \n\n" + ex.ToString());
                                }

                                // OK is false here only when the curve was read; in line mode that
                                // adds the curve's attribute row.
                                if (!(OK))
                                {
                                    if (rdbLinha.Checked)
                                    {
                                        List<string> daux = new List<string>();
                                        daux.Add(stream.Field.Farm.Client.Name);
                                        daux.Add(stream.Field.Farm.Name);
                                        daux.Add(stream.Field.Name);
                                        daux.Add(curve.Name);
                                        daux.Add(curve.Heading.TargetValue.ToString());
                                        listaAtt.Add(daux);
                                    }
                                }
                                else
                                {
                                    return;
                                }
                                lblStatus.Text = "";
                                // The counter steps once per exported curve and is passed to the
                                // shape builders as the next free number.
                                countExportados++;
                            }
                        }
                    }
                }
                // Every path that sets OK returns, so the curve shape is always attempted here.
                if (!(OK))
                {
                    try
                    {
                        if (rdbPonto.Checked)
                        {
                            // In point mode all curve points go into one shape with empty client,
                            // farm and field values.
                            CriaShapePontos_CTL(countExportados, "", "", "", listaSeguidores, worker, e);
                        }
                        else if (rdbLinha.Checked)
                        {
                            // Line mode uses listaCurvas with one attribute row per curve; polygon
                            // mode builds nothing from the curves.
                            CriaShapeLinha_AB(countExportados, listaAtt, listaCurvas, worker, e);
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(I18n.TXT("@JD_IMP_Erro_CAB3") + ": \n\n" + ex.ToString());
                    }
                }

                // One try covers the whole boundary pass, so an exception from PercorreBoundary
                // ends the pass and is reported, while an import failure only skips its field.
                try
                {
                    int countExportadosAux = 1;
                    foreach (var item in model.GetStreams(TargetStreamType.Field))
                    {
                        IFieldImportExportStream stream = (IFieldImportExportStream)item;

                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            // break rather than return, so RETORNO.TXT is still written after a
                            // cancel at this step.
                            break;
                        }

                        try
                        {
                            // A field that fails to import is skipped without counting.
                            stream.Import();
                        }
                        catch
                        {
                            continue;
                        }

                        // Fields without a boundary are skipped. The boundary is exported only for
                        // fields that own an exported curve, numbered from 1 independently of the
                        // curve count.
                        if (stream.Boundary != null)
                        {
                            // Field ids are compared as strings, in the same ToString form stored
                            // in listaUNICO.
                            string normID = stream.Boundary.FieldID.ToString();
                            if (listaUNICO.Contains(normID))
                            {
                                PercorreBoundary(stream, countExportadosAux, worker, e);
                                countExportadosAux++;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_CAB2") + ": \n\n" + ex.ToString());
                }

                // By this point QtCorrompidos includes the curves whose spatial layer failed to
                // load in this run.
                StreamWriter w = new StreamWriter(_dirDados + "\\RETORNO.TXT", false);

                if (QtCorrompidos > 0)
                {
                    MessageBox.Show(I18n.TXT("@JD_IMP_Erro_1") + "!", I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }

                if (QtSemPontos > 0)
                {
                    if (QTLOG == QtSemPontos)
                    {
                        MessageBox.Show(I18n.TXT("@JD_IMP_Erro_2") + "!", I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);

                        w.WriteLine("0");
                        w.Close();

                        Application.Exit();
                        return;
                    }
                    else
                    {
                        if (QTLOG > QtSemPontos)
                        {
                            MessageBox.Show(QtSemPontos + " " + I18n.TXT("@JD_IMP_Erro_3"), I18n.TXT("@JD_IMP_APPNAME"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                    }
                }
                else
                {
                    if (ckbElev.Checked)
                    {
                        if (ckbSurface.Checked)
                        {
                            w.WriteLine("3");
                        }
                        else
                        {
                            w.WriteLine("2");
                        }
                    }
                    else
                    {
                        w.WriteLine("1");
                    }
                    w.Close();
                }

                // The listing includes the boundary files just written by the pass above.
                string[] files = Directory.GetFiles(_dirDados);
                {

                    FeatureSet limitesContorno = new FeatureSet(FeatureType.Polygon);

                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TIPO"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_NOME"), typeof(string)));
                    limitesContorno.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_PASSAVEL"), typeof(string)));

                    pbrImport.Invoke(new Action(delegate
                    {
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = files.Count();
                    }));

                    foreach (string file in files)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        // Only CONTORNO files are merged; the curve file is not reloaded from the
                        // directory.
                        if (file.EndsWith(".shp") & file.Contains("CONTORNO"))
                        {
                            FeatureSet a = new FeatureSet(limitesContorno.FeatureType);

                            try
                            {
                                IFeatureSet fs = FeatureSet.Open(file);
                                foreach (DotSpatial.Data.Feature f in fs.Features)
                                {
                                    if (worker.CancellationPending)
                                    {
                                        e.Cancel = true;
                                        return;
                                    }

                                    limitesContorno.AddFeature(f);

                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow.BeginEdit();

                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_NOME")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_NOME")];
                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")] = f.DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")];

                                    limitesContorno.Features[limitesContorno.Features.Count - 1].DataRow.EndEdit();
                                }
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(ex.ToString());
                            }

                        }

                        pbrImport.Invoke(new Action(delegate
                        {
                            pbrImport.Increment(1);
                            pbrImport.Refresh();
                            double value = (100f / (float)pbrImport.Maximum) * (float)pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LIMITES") + " (" + value.ToString("#") + "%)", new Font("Arial", 10.25f, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                        }));
                    }

                    // These are the same closing steps as in AB-line mode: the append, the
                    // boundary save, the listing of both UNICO paths and the cleanup, all inside
                    // one try.
                    try
                    {
                        string tmpPYLog = @"" + _dirDados + "\\LTRANSFER.TXT";

                        StreamWriter ws = new StreamWriter(tmpPYLog, true);

                        ws.WriteLine("1");
                        ws.Close();

                        if (limitesContorno.Features.Count > 0)
                        {
                            limitesContorno.Projection = KnownCoordinateSystems.Geographic.World.WGS1984;
                            limitesContorno.SaveAs(@"" + _dirDados + @"\UNICO - LIM.shp", false);
                            SalvaLista(@"" + _dirDados + @"\UNICO - LIM.shp");
                        }

                        // OK is always false here, so UNICO.shp is always passed to SalvaLista in
                        // this mode.
                        if (!(OK))
                        {
                            SalvaLista(@"" + _dirDados + @"\UNICO.shp");
                        }

                        LimpaDir("Transfers");
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.ToString());
                    }

                    btnImport.Invoke(new Action(delegate
                    {
                        btnImport.Enabled = true;
                    }));

                    btnSair.Invoke(new Action(delegate
                    {
                        btnSair.Enabled = true;
                    }));

                    // This is the last step of AB-curve mode before Application.Exit.
                    SystemSounds.Exclamation.Play();
                }
            }
            // Reached by every branch that did not return early, so the application closes after
            // each run whatever the outcome.
            Application.Exit();
        }
    }
}
