/*
 * Writes imported field data as shapefiles in the folder held by _dirDados, using DotSpatial
 * feature sets: a coverage line with per-record attributes, a boundary polygon, control points,
 * control lines split by a Z flag, and flag points. Each writer builds a FeatureSet, adds columns
 * named by translated text from I18n.TXT, fills the rows by looking up those same names, tags WGS
 * 1984 and calls SaveAs only when the set holds features. The writers that take a BackgroundWorker
 * check it for cancellation and report progress to pbrImport through Invoke. Most output names
 * carry a three-digit number found by counting files already in the folder.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using MessageDialog = Ookii.Dialogs.WinForms.TaskDialog;
using System.Linq.Expressions;
using AGK_Translation_Loader;
using DotSpatial.Data;
using DotSpatial.Topology;
using Dot = DotSpatial.Projections;

namespace ImportaDados
{
    public partial class Form1 : Form
    {
       private void CriaShapeCoverage(int num, List<Coordinate> vertices, List<string> propi, double largImpl, bool completo, BackgroundWorker worker, DoWorkEventArgs e)
        {
            // Any failure here, including a bad number in `propi`, ends up in the catch, so no
            // file is written and the error is shown.
            try
            {
                // The whole vertex list becomes one line feature, so the set holds one feature and
                // one attribute row.
                Feature f = new Feature(new LineString(vertices));
                FeatureSet fs = new FeatureSet(f.FeatureType);

                fs.Features.Add(f);

                // Rows below look columns up by the same I18n.TXT calls, so a key changed here
                // must change there too.
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Elevacao"), typeof(double)));


                // With completo false the table has only elevation and implement width. The 15
                // extra columns follow the order of the 15 values read per record from propi.
                if (completo == true)
                {
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Direcao"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Delta"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Erro_HGPS"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Erro_VGPS"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Tipo_Sinal"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Hora"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Umid_Ar"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Temp_Ar"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Vel_Vento"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Temp_Solo"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Dir_Vento"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Clima"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Umid_Solo"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Vel_Veic"), typeof(double)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Consumo"), typeof(double)));
                }
                fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Larg_Impl"), typeof(double)));





                int cont = 0;

                // propi is read in blocks of 15 strings, block n starting at index 15 * n. With 0
                // or 1 entries the bound is 0 or -15, no pass runs and the row keeps no values.
                // With 31 entries the bound is 450.
                for (int i = 0; i < (propi.Count - 1) * 15; i += 15)
                {
                    // Cancelling only ends the loop; the save below still runs on the row as it
                    // stands.
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        break;
                    }
                    else
                    {

                        fs.Features[cont].DataRow.BeginEdit();

                        // With one feature, cont is 0 here, so this is the first vertex's
                        // elevation.
                        fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Elevacao")] = vertices[cont].Z;

                        if (completo == true)
                        {
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Direcao")] = Convert.ToDouble(propi[i + 0]);
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Delta")] = Convert.ToDouble(propi[1 + i]);
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Erro_HGPS")] = Convert.ToDouble(propi[2 + i]);
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Erro_VGPS")] = Convert.ToDouble(propi[3 + i]);
                            // Signal type, time, wind direction, weather and soil moisture are
                            // kept as text, matching their string columns.
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Tipo_Sinal")] = propi[4 + i];
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Hora")] = propi[5 + i];
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Ar")] = Convert.ToDouble(propi[6 + i]);
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Temp_Ar")] = Convert.ToDouble(propi[7 + i]);
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Vel_Vento")] = Convert.ToDouble(propi[8 + i]);
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Temp_Solo")] = Convert.ToDouble(propi[9 + i]);
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Dir_Vento")] = propi[10 + i];
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Clima")] = propi[11 + i];
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Solo")] = propi[12 + i];
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Vel_Veic")] = Convert.ToDouble(propi[13 + i]);
                            fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Consumo")] = Convert.ToDouble(propi[14 + i]);

                        }


                        fs.Features[cont].DataRow[I18n.TXT("@JD_IMP_ATT_Larg_Impl")] = largImpl;

                        fs.Features[cont].DataRow.EndEdit();
                        cont++;

                        // Stops once every feature has a row. With the single line feature this
                        // ends the loop after the first block, so only propi[0] to propi[14] are
                        // written.
                        if (cont == fs.Features.Count) break;
                    }
                }



                // The num argument is replaced by the count of files matching *Transfer*.shp plus
                // one. CriaShapeLinha_CTL counts the same pattern, so lines and coverage share one
                // number sequence.
                if (fs.Features.Count > 0)
                {
                    //Salva
                    num = Directory.GetFiles(_dirDados, "*Transfer*.shp", SearchOption.TopDirectoryOnly).Length + 1;

                    string num2;

                    // Pads to three digits: 4 existing files give num 5 and "005", 9 give "010",
                    // and 100 or more are used as is.
                    if (num < 10)
                        num2 = "00" + num.ToString();
                    else
                    {
                        if (num > 9 && num < 100)
                            num2 = "0" + num.ToString();
                        else
                            num2 = num.ToString();
                    }

                    string f1 = _dirDados + "\\Transfer_" + num2 + ".shp";

                    // WGS 1984 geographic means X and Y are stored as longitude and latitude
                    // degrees.
                    fs.Projection = Dot.KnownCoordinateSystems.Geographic.World.WGS1984;

                    // The true argument lets SaveAs replace a file of the same name.
                    fs.SaveAs(f1, true);
                }
            }
            catch (Exception ex)
            {
                // ex.ToString() shows the message together with the stack trace.
                MessageBox.Show(ex.ToString());
            }
        }


        private void CriaShapeLimite(int num, string t, string fa, string c, string tipo, string nomeB, string passavel, List<Coordinate> verticesPoly)
        {
            Feature f = new Feature();
            f.ShapeType = ShapeType.Polygon;

            FeatureSet fs = new FeatureSet(FeatureType.Polygon);



            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));

            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TIPO"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_NOME"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_PASSAVEL"), typeof(string)));

            try
            {
                // An error while adding the vertex list is dropped. If no feature ends up in the
                // set, the attribute block below throws too, is also dropped, and the count check
                // skips the save.
                fs.Features.Add(verticesPoly);
            }
            catch (Exception) { }

            try
            {
                // Only the first feature gets the client, farm, field, type, name and passable
                // values.
                fs.Features[0].DataRow.BeginEdit();

                fs.Features[0].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = c;
                fs.Features[0].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = fa;
                fs.Features[0].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = t;
                fs.Features[0].DataRow[I18n.TXT("@JD_IMP_ATT_TIPO")] = tipo;
                fs.Features[0].DataRow[I18n.TXT("@JD_IMP_ATT_NOME")] = nomeB;
                fs.Features[0].DataRow[I18n.TXT("@JD_IMP_ATT_PASSAVEL")] = passavel;
                fs.Features[0].DataRow.EndEdit();

            }
            catch (Exception) { }



            if (fs.Features.Count > 0)
            {
                //Salva
                num = Directory.GetFiles(_dirDados, "*CONTORNO.shp", SearchOption.TopDirectoryOnly).Length + 1;

                string num2;

                if (num < 10)
                    num2 = "00" + num.ToString();
                else
                {
                    if (num > 9 && num < 100)
                        num2 = "0" + num.ToString();
                    else
                        num2 = num.ToString();
                }

                string f1 = _dirDados + "\\" + num2 + "CONTORNO.shp";

                fs.Projection = Dot.KnownCoordinateSystems.Geographic.World.WGS1984;

                fs.SaveAs(f1, true);
            }
        }

        private void CriaShapePontos_CTL(int num, string t, string fa, string c, List<Coordinate> vertices, BackgroundWorker worker, DoWorkEventArgs e)
        {
            Feature f = new Feature();
            f.ShapeType = ShapeType.PointZ;

            FeatureSet fs = new FeatureSet(FeatureType.Point);
            // The Z coordinate type keeps each point's elevation in the geometry as well as in the
            // elevation column.
            fs.CoordinateType = CoordinateType.Z;

            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Elevacao"), typeof(double)));


            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));

            try
            {
                // The loop below pairs Features[i] with vertices[i]; an index with no feature
                // throws, and the catch leaves that point without attributes.
                fs.Features.Add(vertices);
            }
            catch (Exception) { }


            #region BARRA DE PROGRESSO
            // This runs on the worker thread, so the bar is set through Invoke on the UI thread.
            // The maximum is the vertex count, one step per point.
            pbrImport.Invoke((Action)(() =>
            {
                pbrImport.Minimum = 0;
                pbrImport.Maximum = vertices.Count;
                pbrImport.Value = 0;
            }));

            #endregion

            for (int i = 0; i < vertices.Count; i++)
            {
                // After a cancel, the points already in the set are still saved below.
                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }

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
                pbrImport.Invoke((Action)(() =>
                {
                    #region BARRA DE PROGRESSO
                    pbrImport.Increment(1);
                    pbrImport.Refresh();
                    // With Maximum 200 and Value 50 this gives 0.5 * 50 = 25. The "#" format
                    // rounds to a whole number, so 24.6 shows as 25.
                    double percent = (100.0 / pbrImport.Maximum * pbrImport.Value);
                    // Text drawn through CreateGraphics is not kept by the control, so it is
                    // painted again after every Refresh. It sits 150 pixels left of centre and 8
                    // above the middle.
                    pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_ADA2") + " (" + percent.ToString("#") + @"%)",
                    new Font("Arial", (float)10.25, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - (150), pbrImport.Height / 2 - 8));

                    #endregion
                }));

            }

            if (fs.Features.Count > 0)
            {
                //Salva
                string path = _dirDados + "\\" + "UNICO.shp";


                // The name is fixed as UNICO.shp, so with overwrite true each run replaces the
                // file from the one before.
                fs.Projection = Dot.KnownCoordinateSystems.Geographic.World.WGS1984;

                fs.SaveAs(path, true);
            }
        }
        private void CriaShapeLinha_CTL(int num, string t, string fa, string c, List<Coordinate> vertices, BackgroundWorker worker, DoWorkEventArgs e)
        {
            // Lvertices collects runs of consecutive vertices whose rounded Z is 1. vert is the
            // run being built.
            List<List<Coordinate>> Lvertices = new List<List<Coordinate>>();
            List<Coordinate> vert = new List<Coordinate>();

            for (int i = 0; i < vertices.Count; i++)
            {

                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }

                // Any vertex whose Z does not round to 1 ends the current run and is itself
                // dropped. Z values 1, 1, 0, 1, 1, 1 give runs {v0, v1} and {v3, v4, v5}.
                // Math.Round rounds halves to even, so 0.5 counts as 0 and 1.4 as 1.
                if (Math.Round(vertices[i].Z) != 1)
                {
                    if (vert.Count > 0)
                    {
                        Lvertices.Add(vert);
                        vert = new List<Coordinate>();
                    }
                }
                else
                {
                    vert.Add(vertices[i]);
                }
            }

            // The last run has no break vertex after it, so it is closed here.
            if (vert.Count > 0) { Lvertices.Add(vert); }

            // With no run, no feature set is built and nothing is saved.
            if (Lvertices.Count > 0)
            {
                FeatureSet fs = new FeatureSet(FeatureType.Line);
                Feature f = new Feature();

                pbrImport.Invoke((Action)(() =>
                {
                    #region BARRA DE PROGRESSO
                    pbrImport.Minimum = 0;
                    // The bar now advances once per run, not once per vertex.
                    pbrImport.Maximum = Lvertices.Count;


                    #endregion
                }));



                try
                {
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
                    fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
                }
                catch
                {

                }

                for (int i = 0; i < Lvertices.Count; i++)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        break;
                    }


                    try
                    {
                        // Each run becomes its own line feature. A run that the constructor or Add
                        // rejects is skipped by the catch, and the loop goes on.
                        f = new Feature(new LineString(Lvertices[i]));
                        fs.Features.Add(f);

                        // The row is the line just added, also when an earlier run failed.
                        f.DataRow.BeginEdit();

                        f.DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = c;
                        f.DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = fa;
                        f.DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = t;
                        f.DataRow.EndEdit();
                    }
                    catch (Exception)
                    {

                    }
                    pbrImport.Invoke((Action)(() =>
                    {
                        #region BARRA DE PROGRESSO
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                        double percent = (100.0 / pbrImport.Maximum * pbrImport.Value);
                        pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_ADA3") + " (" + percent.ToString("#") + @"%)",
                        new Font("Arial", (float)10.25, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - (150), pbrImport.Height / 2 - 8));

                        #endregion
                    }));



                }




                if (fs.Features.Count > 0)
                {
                    //Salva
                    num = Directory.GetFiles(_dirDados, "*Transfer*.shp", SearchOption.TopDirectoryOnly).Length + 1;



                    string num2;

                    if (num < 10)
                        num2 = "00" + num.ToString();
                    else
                    {
                        if (num > 9 && num < 100)
                            num2 = "0" + num.ToString();
                        else
                            num2 = num.ToString();
                    }


                    string f1 = _dirDados + "\\Transfer_" + num2 + ".shp";

                    fs.Projection = Dot.KnownCoordinateSystems.Geographic.World.WGS1984;

                    // Here SaveAs gets overwrite false, while the other writers pass true.
                    fs.SaveAs(f1, false);
                }
            }
        }
        /// <summary>
        /// Dados[i] holds four strings for point i: client, farm, field and flag, in that order.
        /// </summary>
        private void CriaShapePontos_FLAGS(int num, List<List<String>> Dados, List<Coordinate> vertices, BackgroundWorker worker, DoWorkEventArgs e)
        {
            Feature f = new Feature();

            FeatureSet fs = new FeatureSet(FeatureType.Point);

            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_CLIENTE"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FAZENDA"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_TALHAO"), typeof(string)));
            fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_FLAG"), typeof(string)));

            try
            {
                // The loop pairs Features[i] with vertices[i] and Dados[i], so all three lists
                // must line up by index.
                fs.Features.Add(vertices);
            }
            catch (Exception) { }


            #region BARRA DE PROGRESSO
            pbrImport.Invoke((Action)(() =>
            {
                pbrImport.Minimum = 0;
                // Value is not reset here, only Minimum and Maximum.
                pbrImport.Maximum = vertices.Count;
            }));

            #endregion
            for (int i = 0; i < vertices.Count; i++)
            {
                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }
                try
                {
                    fs.Features[i].DataRow.BeginEdit();

                    // A Dados row with fewer than four entries, or fewer rows than vertices,
                    // throws. The catch then moves on to the next point.
                    fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_CLIENTE")] = Dados[i][0];
                    fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_FAZENDA")] = Dados[i][1];
                    fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_TALHAO")] = Dados[i][2];
                    fs.Features[i].DataRow[I18n.TXT("@JD_IMP_ATT_FLAG")] = Dados[i][3];
                    fs.Features[i].DataRow.EndEdit();
                }
                catch (Exception)
                {
                }

                pbrImport.Invoke((Action)(() =>
                {
                    #region BARRA DE PROGRESSO

                    pbrImport.Increment(1);
                    pbrImport.Refresh();
                    double percent = (100.0 / pbrImport.Maximum * pbrImport.Value);

                    pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_FLAGS2") + " (" + percent.ToString("#") + @"%)",
                        new Font("Arial", (float)10.25, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - (150), pbrImport.Height / 2 - 8));

                    #endregion
                }));
            }


            if (fs.Features.Count > 0)
            {
                //Salva
                num = Directory.GetFiles(_dirDados, "FLAGS_*.shp", SearchOption.TopDirectoryOnly).Length + 1;

                string num2;

                if (num < 10)
                    num2 = "00" + num.ToString();
                else
                {
                    if (num > 9 && num < 100)
                        num2 = "0" + num.ToString();
                    else
                        num2 = num.ToString();
                }

                string f1 = _dirDados + "\\FLAGS_" + num2 + ".shp";

                fs.Projection = Dot.KnownCoordinateSystems.Geographic.World.WGS1984;

                fs.SaveAs(f1, true);
            }
        }


    }
}
