/*
 * Writes a copy of a shapefile with coincident duplicate features dropped, optionally keeping
 * chosen attribute columns and splitting features by a numeric field's range. Picking a file runs
 * BuscaAttList, which opens it into _fs_ori and lists its columns as checked tree nodes. "Ler
 * valores" and "Executar limpeza" both start the one BackgroundWorker with a string argument that
 * bgw_DoWork routes to LeValores or Processa. Processa copies the bounds and checked columns into
 * fields, then ProcessaSHP walks every feature and saves up to three shapefiles beside the input.
 * Botoes moves each enable/disable change onto the UI thread, because worker code calls it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DotSpatial.Data;
using DotSpatial.Topology;
using AGK_Translation_Loader;



namespace ShapeCleaner
{
    public partial class ShapeClean : Form
    {
        /// <summary>
        /// Looks up ID in the Idioma resources for Program.myCultureInfo. ResourceManager.GetString
        /// returns null when the key is absent, so callers can get null rather than an exception.
        /// </summary>
        public string TXT(string ID)
        {
            return Idioma.ResourceManager.GetString(ID, Program.myCultureInfo);
        }

        #region "Variáveis"
        /// <summary>
        /// Source feature set opened by BuscaAttList on the UI thread and later read from the
        /// worker thread by ProcessaSHP, ExtraiValores and LeValores. It stays null until a file
        /// has been chosen.
        /// </summary>
        private IFeatureSet _fs_ori;
        /// <summary>
        /// Button states applied by Botoes: BLOQUEADO while the worker runs, LIBERADO after a
        /// cleaning run or a stop, and CARREGADO after values have been read, which also re-enables
        /// processing.
        /// </summary>
        private enum Processamento { BLOQUEADO, LIBERADO, CARREGADO };

        private string _shapefile = "";
        /// <summary>
        /// Holds the argument of the last worker run ("Processa" or "LeValores"). btnStop_Click
        /// reads it to decide whether to append the interrupted message to the status.
        /// </summary>
        private string calledFrom = "";
        /// <summary>
        /// Names of the tree nodes that were checked when Processa started. ProcessaSHP copies only
        /// these columns into the output sets.
        /// </summary>
        private List<string> _LCampos = new List<string>();

        /// <summary>
        /// Range bounds parsed from txtMin/txtMax. Null means the box was empty, and ProcessaSHP
        /// widens a null bound to double.MinValue or double.MaxValue once a numeric filter field is
        /// active.
        /// </summary>
        private double? _minimo;
        private double? _maximo;

        #endregion "Variáveis"

        public ShapeClean()
        {
            InitializeComponent();
            // Every visible caption is replaced with a localized string, so the designer texts
            // only show if a key is missing.
            this.Text = I18n.TXT("@SHP_CLEAN_APPNAME");
            lbVersao.Text = I18n.TXT("@VERSAO")+ ": " + System.Windows.Forms.Application.ProductVersion;
            gb1.Text = I18n.TXT("@SHP_CLEAN_gb1");
            gb2.Text = I18n.TXT("@SHP_CLEAN_gb2");
            lbMin.Text = I18n.TXT("@SHP_CLEAN_lbMin");
            lbMax.Text = I18n.TXT("@SHP_CLEAN_lbMax");
            btnProcessa.Text = I18n.TXT("@SHP_CLEAN_btnProcessa");
            btnLer.Text = I18n.TXT("@SHP_CLEAN_btnLer");
            btnStop.Text = I18n.TXT("@SHP_CLEAN_btnStop");
            btnSair.Text = I18n.TXT("@SHP_CLEAN_btnSair");
            ckb2D.Text = I18n.TXT("@SHP_CLEAN_ckb2D");
            ckbAtt.Text = I18n.TXT("@SHP_CLEAN_ckbAtt");
            ckbFiltra.Text = I18n.TXT("@SHP_CLEAN_ckbFiltra");
            toolTip1.SetToolTip(ckbFiltra, I18n.TXT("@SHP_CLEAN_ckbFiltraTooltip"));
            status.Text = "";
        }

        #region "Controle do Background"

        /// <summary>
        /// Runs on the worker thread. Anything that touches controls from here has to go through
        /// Invoke.
        /// </summary>
        private void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            BackgroundWorker worker = sender as BackgroundWorker;
            // A cancel requested before the work starts ends the run at once, and neither Processa
            // nor LeValores is called.
            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return;
            }

            // The argument string selects the job. An unknown string matches no case and the
            // worker finishes without doing anything.
            calledFrom = e.Argument.ToString();
            switch (calledFrom)
            {
                case "Processa":
                    this.Processa(worker, e);
                    break;

                case "LeValores":
                    this.LeValores(worker, e);
                    break;

            } //fim do switch
        }

        private void bgw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Any finished run would return the buttons to the LIBERADO state.
            Botoes(Processamento.LIBERADO);

        }

        private void bgw_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
        }

        /// <summary>
        /// Asks a running worker to stop, then pumps the message loop until it finishes. The
        /// pumping matters: the worker blocks on Invoke calls that need the UI thread, so a plain
        /// wait would hang. Both start handlers call this before RunWorkerAsync so that two runs
        /// never overlap.
        /// </summary>
        private void CancelaBackgroundSafe()
        {
            if (bgw.IsBusy)
            {
                bgw.CancelAsync();
            }
            while (bgw.IsBusy)
            {
                Application.DoEvents();
            }
            bgw.Dispose();
        }

        private void btnStop_Click(object sender, EventArgs e)
        {
            // The buttons are released here as well, because a cancelled Processa returns early
            // through its cancel checks.
            CancelaBackgroundSafe();
            Botoes(Processamento.LIBERADO);
            if (calledFrom == "Processa")
            {
                status.Text = status.Text + " - " + I18n.TXT("@SHP_CLEAN_lbStatus_Interromper");
            }
        }

        #endregion "Controle do Background"

        /// <summary>
        /// Returns a status message: a finish message, an empty-file message or a save-error
        /// message. It returns null when cancelled, and Processa then leaves the status text
        /// unchanged. A feature is kept unless it has a coincident duplicate or fails the range
        /// filter.
        /// </summary>
        private string ProcessaSHP(string shp_entrada, BackgroundWorker worker, DoWorkEventArgs e)
        {

            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return null;
            }

            // An empty source produces no output files and only the empty message.
            int contTotal = _fs_ori.ShapeIndices.Count;
            if (contTotal == 0)
            {
                return I18n.TXT("@SHP_CLEAN_status_Vazio");
            }

            //Configura da FeatureSet de saida
            CoordinateType coordType;
            // The 2D checkbox picks the coordinate type of both output sets: Regular drops Z,
            // otherwise Z is kept.
            if (ckb2D.Checked)
            {
                coordType = CoordinateType.Regular;
            }
            else
            {
                coordType = CoordinateType.Z;

            }
            // Collects the kept feature of each duplicate group in which every value fell outside
            // the range. These are saved to their own file after the main output.
            IList<IFeature> FPontosDuplicados = new List<IFeature>();
            IFeatureSet fs = new FeatureSet(_fs_ori.FeatureType) { CoordinateType = coordType };
            // Receives single features whose value is outside the range. It exists only when
            // "Eliminar fora do intervalo" is checked, so every use of it below is guarded by that
            // same checkbox.
            IFeatureSet fsf = null; //filtrados se houver

            if (ckbFiltra.Checked)
            {
                fsf = new FeatureSet(_fs_ori.FeatureType) { CoordinateType = coordType };
            }

            var campo = string.Empty;
            // The selected field is read through Invoke because the TreeView belongs to the UI
            // thread. With no node selected, campo stays empty and the range tests stay off.
            tree.Invoke(
                new Action(() =>
                {
                    campo = tree.SelectedNode?.Text ?? "";
                })
            );

            bool testaFiltros = false;
            var attTypes = _fs_ori.GetColumns();
            Type attType = null;

            // Builds the output schemas from the source columns whose names are in _LCampos,
            // keeping each column's type, and adds the same columns to fsf so that both sets take
            // attributes the same way.
            if (ckbAtt.Checked)
            {
                foreach (DataColumn att in attTypes)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return null;
                    }
                    if (_LCampos.IndexOf(att.ColumnName) > -1)
                    {
                        attType = att.DataType;
                        fs.DataTable.Columns.Add(att.ColumnName, att.DataType);
                        if (ckbFiltra.Checked)
                        {
                            fsf.DataTable.Columns.Add(att.ColumnName, att.DataType);
                        }

                        // Range tests run only when the selected field is one of the kept columns
                        // and its type is Double. Any other type leaves testaFiltros false.
                        if (att.ColumnName == campo && attType == typeof(Double))
                        {
                            testaFiltros = true;
                        }
                    }
                }
            }
            if (testaFiltros)
            {
                //Se os campos forem em branco, todos os valores são considerados
                if (_minimo == null)
                {
                    // Example: an empty min box and a max box of 50 give the test range
                    // double.MinValue to 50.
                    _minimo = double.MinValue;
                }
                if (_maximo == null)
                {
                    _maximo = double.MaxValue;
                }
            }


            // Indices already taken into some group. The main loop skips them, so each duplicate
            // is written at most once, by the first record of its group.
            List<int> indexAnalisados = new List<int>();

            // The progress bar counts every record, including the ones skipped as already
            // analysed.
            pbrImport.Invoke(
                new Action(() =>
                {
                    pbrImport.Value = 0;
                    pbrImport.Minimum = 0;
                    pbrImport.Maximum = contTotal;
                })
            );

            int contFiltrosApagar = 0;
            int contFiltros = 0;

            this.Invoke(
                new Action(() =>
                {
                    this.Cursor = Cursors.WaitCursor;
                })
            );
            for (int recno = 0; recno < contTotal; recno++)
            {

                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    return null;
                }

                // The filtered count appears in the progress text only when range filtering is on.
                if (ckbFiltra.Checked)
                {
                    this.Invoke(new Action(() => status.Text = I18n.TXT("@SHP_CLEAN_status_Processando") + ": " + string.Format("{0,0:N0}", recno) + " " + I18n.TXT("@SHP_CLEAN_status_De") + " " + string.Format("{0,0:N0}", contTotal) + ". " + I18n.TXT("@SHP_CLEAN_status_Filtrados") + ": " + string.Format("{0,0:N0}", contFiltros) + ". " + I18n.TXT("@SHP_CLEAN_status_Apagados") + ": " + string.Format("{0,0:N0}", contFiltrosApagar)));
                }
                else
                {
                    this.Invoke(new Action(() => status.Text = I18n.TXT("@SHP_CLEAN_status_Processando") + ": " + string.Format("{0,0:N0}", recno) + " " + I18n.TXT("@SHP_CLEAN_status_De") + " " + string.Format("{0,0:N0}", contTotal) + ". " + I18n.TXT("@SHP_CLEAN_status_Apagados") + ": " + string.Format("{0,0:N0}", contFiltrosApagar)));
                }

                pbrImport.Invoke(
                    new Action(() =>
                    {
                        pbrImport.Increment(1);
                        pbrImport.Refresh();
                    })
                );


                if (indexAnalisados.Contains(recno))
                {
                    continue;
                }
                // fI starts as the current record. In a duplicate group it can be swapped for the
                // group's highest-valued member, or set to null when nothing should be written.
                IFeature fI = _fs_ori.GetFeature(recno);
                IFeature fo = null; //Feature fora se houver
                IList<Coordinate> coordsI = fI.BasicGeometry.Coordinates;
                // A square 2e-8 units wide around the feature's first vertex, written as xmin,
                // ymin, xmax, ymax. Example: a first vertex at (10, 20) gives 9.99999999 to
                // 10.00000001 in X and 19.99999999 to 20.00000001 in Y. Only shapes that the
                // DotSpatial selection finds in this tiny box become candidates.
                double[] box = new double[4] {
                            coordsI[0].X-0.00000001,
                            coordsI[0].Y-0.00000001,
                            coordsI[0].X+0.00000001,
                            coordsI[0].Y+0.00000001
                        };
                Extent ext = new Extent(box);
                List<int> indexFIs = _fs_ori.SelectIndices(ext);

                // All candidates are marked at once. Those that turn out to differ from fI are
                // unmarked inside the loop below, so they still get their own pass.
                indexAnalisados.AddRange(indexFIs);
                int indFs = recno;

                // A group needs at least two candidates. A lone feature goes to the range test in
                // the else branch instead.
                if (indexFIs?.Count > 1)
                {
                    var attsVals = new List<double>();
                    var TiraFiltrados = new List<int>();
                    var attsInd = new List<int>();
                    for (int i = 0; i < indexFIs.Count; i++)
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return null;
                        }
                        IFeature fF = _fs_ori.GetFeature(indexFIs[i]);
                        try
                        {
                            // Difference keeps the part of fF that lies outside fI, so an empty
                            // result means fF adds nothing beyond fI and counts as its duplicate.
                            // fI itself is always among the candidates and gives an empty
                            // difference. A comparison that throws skips the candidate but leaves
                            // it marked as analysed.
                            if (FeatureExt.Difference(fF, fI)?.Coordinates.Count > 0)
                            {
                                indexAnalisados.Remove(indexFIs[i]);
                                continue;
                            }
                        }
                        catch
                        {
                            continue;
                        }
                        if (ckbAtt.Checked)
                        {
                            if (testaFiltros)
                            {
                                // A null value counts as 0.0. Both bounds are non-null at this
                                // point, because testaFiltros has already filled in defaults.
                                object oVal = _fs_ori.DataTable.Rows[indexFIs[i]][campo];
                                var val = oVal != DBNull.Value ? Convert.ToDouble(oVal) : 0.0;
                                if (val >= _minimo && val <= _maximo)
                                {
                                    attsVals.Add(val);
                                    attsInd.Add(indexFIs[i]);
                                }
                                else
                                {
                                    TiraFiltrados.Add(indexFIs[i]);
                                }
                            }
                        }
                    }
                    if (ckbAtt.Checked)
                    {

                        if (testaFiltros)
                        {
                            // Out-of-range candidates leave indexFIs, so the counts below only
                            // consider members inside the range.
                            for (int j = 0; j < TiraFiltrados.Count; j++) //caso algum valor esteja fora dos limites ele serão filtrados ao salvar
                            {
                                indexFIs.Remove(TiraFiltrados[j]);
                            }

                            if (attsVals.Count > 0) //deve salvar apenas o maior dos valores
                            {
                                // IndexOf returns the first position of the highest value, so ties
                                // keep the earliest in-range candidate. For values [3, 7, 7] the
                                // result is 1. The position is read from attsInd, which holds the
                                // feature index of each value in attsVals.
                                indFs = attsVals.IndexOf(attsVals.Max());
                                // From here fI is the winning member, so its geometry and
                                // attributes are the ones written to fs.
                                fI = _fs_ori.GetFeature(attsInd[indFs]);
                            }
                            else //nenhum dos valores está dentro do filtro
                            {
                                // When every member is outside the range, only the group's first
                                // feature is recorded, in the duplicates file. Nothing from the
                                // group goes to fs or fsf.
                                FPontosDuplicados.Add(fI);
                                fI = null; //opa, valores fora dos limites de filtragem
                                contFiltrosApagar++;
                            }
                        }

                    }
                    //se os atributos foram filtrados e ainda há elementos duplicados:
                    if ((TiraFiltrados.Count > 0) && (fI != null))
                    {
                        // Example: five candidates, two outside the range. indexFIs then holds 3,
                        // so 3 - 1 + 2 = 4 features are counted as removed and one is kept.
                        contFiltrosApagar += indexFIs.Count - 1 + TiraFiltrados.Count; //serão apagados 1 menos que a quantidade de determinados indices (sobrepostos) + os que foram filtrados pelos valores
                    }
                    // Example: three in-range duplicates with values [3, 7, 7] and none filtered
                    // add 3 - 1 = 2. When no range test runs, attsVals stays empty and neither
                    // branch adds to the count.
                    if ((TiraFiltrados.Count == 0) && (attsVals.Count == indexFIs?.Count))
                    {
                        contFiltrosApagar += indexFIs.Count - 1; //serão apagados 1 menos que a quantidade de determinados indices (sobrepostos)
                    }
                }
                else if (ckbFiltra.Checked)
                {
                    // A single feature whose value lies outside the range is moved to fo and goes
                    // to the "outside" set instead of fs.
                    if (testaFiltros)
                    {
                        object oVal = _fs_ori.DataTable.Rows[recno][campo];
                        var val = oVal != DBNull.Value ? Convert.ToDouble(oVal) : 0.0;
                        if (val < _minimo || val > _maximo)
                        {
                            fo = fI;
                            fI = null; //opa, valores fora dos limites de filtragem
                            contFiltros++;
                        }
                    }
                }

                // Rebuilds fo's geometry from copied coordinates rather than adding the source
                // feature itself. A NaN Z becomes 0 here.
                if (fo != null)
                {
                    //Cria a Feature que vai ser salva
                    if (_fs_ori.FeatureType != FeatureType.Polygon)
                    {
                        IList<Coordinate> clpF = new List<Coordinate>();
                        foreach (Coordinate c in fo.BasicGeometry.Coordinates)
                        {
                            Coordinate cF = new Coordinate();
                            if (!double.IsNaN(c.Z))
                            {
                                cF = new Coordinate(c.X, c.Y, c.Z);
                            }
                            else
                            {
                                cF = new Coordinate(c.X, c.Y, 0);
                            }
                            clpF.Add(cF);
                        }
                        Feature fF_w = new Feature(_fs_ori.FeatureType, clpF);
                        fsf.AddFeature(fF_w);

                    }
                    else
                    {
                        // The cast assumes one Polygon per feature. A multipolygon geometry would
                        // throw at this point.
                        Polygon pof = (Polygon)fo.BasicGeometry; //pegando o poligono de destino

                        IList<Coordinate> clpFoE = new List<Coordinate>();
                        foreach (Coordinate c in pof.ExteriorRing.Coordinates)
                        {
                            Coordinate cF = new Coordinate();
                            if (!double.IsNaN(c.Z))
                            {
                                cF = new Coordinate(c.X, c.Y, c.Z);
                            }
                            else
                            {
                                cF = new Coordinate(c.X, c.Y, 0);
                            }
                            clpFoE.Add(cF);

                        }
                        var lrF = new LinearRing(clpFoE);
                        // Hole vertices with a NaN Z are rebuilt as 2D coordinates, unlike the
                        // exterior ring, where a NaN Z becomes 0.
                        int nhole = pof.NumHoles;
                        LinearRing[] hlThoF = new LinearRing[nhole];
                        for (int j = 0; j < nhole; j++)
                        {
                            ILinearRing i_hole = pof.Holes[j];
                            CoordinateList hlF = new CoordinateList();
                            foreach (Coordinate c in i_hole.Coordinates)
                            {
                                if (!double.IsNaN(c.Z))
                                {
                                    hlF.Add(new Coordinate(c.X, c.Y, c.Z));
                                }
                                else
                                {
                                    hlF.Add(new Coordinate(c.X, c.Y));
                                }

                            }
                            var lr = new LinearRing(hlF);
                            hlThoF[j] = lr;
                        }
                        var plyF = new Polygon(lrF, hlThoF); //só tem um poligono em cada linha (multi = erro)
                        fsf.AddFeature(plyF);

                    }

                    if (ckbAtt.Checked)
                    {
                        // The feature just added is the last one in fsf, so its DataRow is filled
                        // column by column with the same-named values from fo's source row.
                        int featuresCount = fsf.Features.Count - 1;
                        IFeature ff = fsf.GetFeature(featuresCount); //Pega o último que foi incluido

                        ff.DataRow.BeginEdit();
                        for (int a = 0; a < fsf.DataTable.Columns.Count; a++)
                        {
                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return null;
                            }
                            string colName = fsf.DataTable.Columns[a].ColumnName;
                            ff.DataRow[colName] = fo.DataRow[colName];
                        }
                        ff.DataRow.EndEdit();
                    }
                }

                // Same rebuild as above, this time for the kept feature into fs. It is skipped
                // when fI was nulled by the range filter or by an all-out-of-range group.
                if ((fI != null) && (fI != null))
                {
                    //Cria a Feature que vai ser salva
                    if (_fs_ori.FeatureType != FeatureType.Polygon)
                    {
                        IList<Coordinate> clp = new List<Coordinate>();
                        foreach (Coordinate c in fI.BasicGeometry.Coordinates)
                        {
                            Coordinate cI = new Coordinate();
                            if (!double.IsNaN(c.Z))
                            {
                                cI = new Coordinate(c.X, c.Y, c.Z);
                            }
                            else
                            {
                                cI = new Coordinate(c.X, c.Y, 0);
                            }
                            clp.Add(cI);
                        }
                        Feature fI_w = new Feature(_fs_ori.FeatureType, clp);
                        fs.AddFeature(fI_w);

                    }
                    else
                    {
                        Polygon pol = (Polygon)fI.BasicGeometry; //pegando o poligono de destino

                        IList<Coordinate> clpE = new List<Coordinate>();
                        foreach (Coordinate c in pol.ExteriorRing.Coordinates)
                        {
                            Coordinate cI = new Coordinate();
                            if (!double.IsNaN(c.Z))
                            {
                                cI = new Coordinate(c.X, c.Y, c.Z);
                            }
                            else
                            {
                                cI = new Coordinate(c.X, c.Y, 0);
                            }
                            clpE.Add(cI);

                        }
                        var lr = new LinearRing(clpE);
                        int nhole = pol.NumHoles;
                        LinearRing[] hlTho = new LinearRing[nhole];
                        for (int j = 0; j < nhole; j++)
                        {
                            ILinearRing i_hole = pol.Holes[j];
                            CoordinateList hl = new CoordinateList();
                            foreach (Coordinate c in i_hole.Coordinates)
                            {
                                if (!double.IsNaN(c.Z))
                                {
                                    hl.Add(new Coordinate(c.X, c.Y, c.Z));
                                }
                                else
                                {
                                    hl.Add(new Coordinate(c.X, c.Y));
                                }

                            }
                            var lr1 = new LinearRing(hl);
                            hlTho[j] = lr1;
                        }
                        var ply = new Polygon(lr, hlTho); //só tem um poligono em cada linha (multi = erro)
                        fs.AddFeature(ply);

                    }

                    if (ckbAtt.Checked)
                    {
                        // This relies on fs having exactly the columns chosen in the schema step,
                        // each of which exists in the source row.
                        int featuresCount = fs.Features.Count - 1;
                        IFeature f = fs.GetFeature(featuresCount); //Pega o último que foi incluido

                        f.DataRow.BeginEdit();
                        for (int a = 0; a < fs.DataTable.Columns.Count; a++)
                        {
                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return null;
                            }
                            string colName = fs.DataTable.Columns[a].ColumnName;
                            f.DataRow[colName] = fI.DataRow[colName];
                        }
                        f.DataRow.EndEdit();
                    }

                }
            }

            // Restores the wait cursor set before the loop. A cancelled run returns earlier and
            // does not pass this point.
            this.Invoke(
                new Action(() =>
                {
                    this.Cursor = Cursors.Default;
                })
            );

            //Configura o arquivo de saída
            if (_fs_ori.Projection.Name != null)
            {
                // A named source projection is reused for the outputs. Otherwise the outputs are
                // labelled WGS1984 without reprojecting any coordinates.
                fs.Projection = _fs_ori.Projection; //esse atribui a projeção durante o salvamento (não tem delay para processar)
                if (ckbFiltra.Checked)
                {
                    fsf.Projection = _fs_ori.Projection;
                }
            }
            else
            {
                fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984; //esse não muda quando reprojeta (como se fosse um cast) para processamento posterior
                if (ckbFiltra.Checked)
                {
                    fsf.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984;
                }
            }
            try
            {
                string sufiPara = string.Empty;
                if (!ckbFiltra.Checked)
                {
                    sufiPara = I18n.TXT("@SHP_CLEAN_Limpo");
                }
                else
                {
                    sufiPara = I18n.TXT("@SHP_CLEAN_sufixo_dentro") + "[" + _minimo.ToString() + "-" + _maximo.ToString() + "]";
                }
                string shp_saida = string.Empty;
                // The output name drops the last four characters of the input path (".shp") and
                // appends "_" and a suffix. Example: "rios.shp" with the clean suffix S becomes
                // "rios_S.shp". The filtered names carry the bounds in brackets.
                shp_saida = shp_entrada.Substring(0, shp_entrada.Length - 4) + "_" + sufiPara + ".shp";
                FileInfo info = new FileInfo(shp_saida);

                this.Invoke(new Action(() => status.Text = I18n.TXT("@SHP_CLEAN_status_SalvaShape") + ": \"" + info.Name + "\""));

                // SaveAs is told to overwrite, so an earlier output with the same name is
                // replaced.
                fs.SaveAs(shp_saida, true);

                //Salva o filtro de fora:
                if (ckbFiltra.Checked)
                {
                    // The "outside" file is written only when at least one feature fell outside
                    // the range.
                    if (fsf.Features.Count > 0)
                    {
                        sufiPara = I18n.TXT("@SHP_CLEAN_sufixo_fora") + "[" + _minimo.ToString() + "-" + _maximo.ToString() + "]";
                        shp_saida = shp_entrada.Substring(0, shp_entrada.Length - 4) + "_" + sufiPara + ".shp";
                        info = new FileInfo(shp_saida);

                        this.Invoke(new Action(() => status.Text = I18n.TXT("@SHP_CLEAN_status_SalvaShape") + ": \"" + info.Name + "\""));

                        fsf.SaveAs(shp_saida, true);
                    }
                }

                //Salva os pontos duplicados:
                if (FPontosDuplicados.Count > 0)
                {
                    // The duplicates set is always labelled WGS1984, whatever the source
                    // projection.
                    FeatureSet fsrem = new FeatureSet(FPontosDuplicados);
                    fsrem.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984;
                    sufiPara = I18n.TXT("@SHP_CLEAN_sufixo_duplicados");
                    shp_saida = shp_entrada.Substring(0, shp_entrada.Length - 4) + "_" + sufiPara + ".shp";
                    info = new FileInfo(shp_saida);

                    this.Invoke(new Action(() => status.Text = I18n.TXT("@SHP_CLEAN_status_SalvaShape") + ": \"" + info.Name + "\""));

                    fsrem.SaveAs(shp_saida, true);
                }

            }
            catch
            {
                // If any save throws, only this message comes back. The summary box is not shown.
                return I18n.TXT("@SHP_CLEAN_status_ErroShape");
            }
            // The summary reports contTotal, the removed count and the outside count. Its first
            // three labels are literal text and are not localized.
            MessageBox.Show("Total de objetos: " + string.Format("{0,0:N0}", contTotal) +
                            "\nDuplicados apagados: " + string.Format("{0,0:N0}", contFiltrosApagar) +
                            "\nFora do intervalo: " + string.Format("{0,0:N0}", contFiltros) +
                            "\n\n\n" + I18n.TXT("@SHP_CLEAN_status_FinalizadoShape"), I18n.TXT("@SHP_CLEAN_status_FinalizadoTitulo"), MessageBoxButtons.OK, MessageBoxIcon.Information);
            GC.Collect();
            return I18n.TXT("@SHP_CLEAN_status_Finalizado") + ": " + string.Format("{0,0:N0}", contFiltrosApagar) + " " + I18n.TXT("@SHP_CLEAN_status_De") + " " + string.Format("{0,0:N0}", contTotal);
        }

        /// <summary>
        /// Runs on the UI thread when a file is picked. It replaces _fs_ori, rebuilds the tree with
        /// every column checked, and sets which options are available.
        /// </summary>
        private void BuscaAttList(string shp_entrada)
        {
            tree.Nodes.Clear();

            _fs_ori = FeatureSet.Open(shp_entrada);

            //Muda para 2D se possível
            ckb2D.Checked = false;
            // 2D conversion is offered only for sources with Z coordinates, and it always starts
            // unchecked.
            if (_fs_ori.CoordinateType == CoordinateType.Z)
            {
                ckb2D.Enabled = true;
            }
            else
            {
                ckb2D.Enabled = false;
            }

            var attTypes = _fs_ori.GetColumns();
            foreach (DataColumn att in attTypes)
            {
                var treeNode = tree.Nodes.Add(att.ColumnName);
                treeNode.Checked = true;
            }

            // A file without columns can be cleaned straight away, with attributes off. Otherwise
            // processing waits until a field is selected in the tree.
            if (tree.Nodes.Count == 0)
            {
                btnProcessa.Enabled = true;
                status.Text = I18n.TXT("@SHP_CLEAN_status_ShapeSemAtributos");
                ckbAtt.Checked = false;
                ckbAtt.Enabled = false;
            }
            else
            {
                btnProcessa.Enabled = false;
                status.Text = I18n.TXT("@SHP_CLEAN_status_Instrucao"); 
                ckbAtt.Checked = true;
                ckbAtt.Enabled = true;
            }

        }

        /// <summary>
        /// Returns one value per record in record order, using 0.0 for nulls. Example: rows 2.5,
        /// null, 9 give [2.5, 0, 9]. It returns null when cancelled, and LeValores then leaves the
        /// boxes untouched.
        /// </summary>
        private List<double> ExtraiValores(string campo, BackgroundWorker worker, DoWorkEventArgs e)
        {
            int contTotal = _fs_ori.ShapeIndices.Count;
            List<double> valor = new List<double>();
            for (int recno = 0; recno < contTotal; recno++)
            {
                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    return null;
                }
                double Att = 0.0;
                object o1 = _fs_ori.DataTable.Rows[recno][campo];
                if (o1 != DBNull.Value)
                {
                    Att = Convert.ToDouble(o1);
                }
                valor.Add(Att);
            }
            return valor;

        }

        /// <summary>
        /// A node must be selected. btnLer only becomes enabled through tree_AfterSelect, and
        /// Botoes disables it again after each run.
        /// </summary>
        private void LeValores(BackgroundWorker worker, DoWorkEventArgs e)
        {
            var campo = "";
            tree.Invoke(
                new Action(() =>
                {
                    campo = tree.SelectedNode.Text;
                })
            );

            // Only Double columns fill the range boxes and switch on filtering. Any other type
            // clears and disables them, along with the filter checkbox.
            if (_fs_ori.GetColumn(campo).DataType == typeof(Double))
            {
                this.Invoke(new Action(() => status.Text = I18n.TXT("@SHP_CLEAN_status_Carregando")));
                var lista = ExtraiValores(campo, worker, e);
                if (lista != null)
                {
                    txtMin.Invoke(
                        new Action(() =>
                        {
                            txtMin.Enabled = true;
                            txtMin.Text = lista.Min().ToString();
                        })
                    );
                    txtMax.Invoke(
                        new Action(() =>
                        {
                            txtMax.Enabled = true;
                            txtMax.Text = lista.Max().ToString();
                        })
                    );

                    ckbFiltra.Invoke(
                        new Action(() =>
                        {
                            ckbFiltra.Enabled = true;
                            ckbFiltra.Checked = true;
                        })
                    );
                }
                this.Invoke(new Action(() => status.Text = I18n.TXT("@SHP_CLEAN_status_Carregado")));
            }
            else
            {
                txtMin.Invoke(
                    new Action(() =>
                    {
                        txtMin.Enabled = false;
                        txtMin.Text = "";
                    })
                );
                txtMax.Invoke(
                    new Action(() =>
                    {
                        txtMax.Enabled = false;
                        txtMax.Text = "";
                    })
                );

                ckbFiltra.Invoke(
                    new Action(() =>
                    {
                        ckbFiltra.Enabled = false;
                        ckbFiltra.Checked = false;
                    })
                );
                this.Invoke(new Action(() => status.Text = I18n.TXT("@SHP_CLEAN_status_CampoTexto")));
            }

            // CARREGADO re-enables processing, so a run can start right after the values are read.
            Botoes(Processamento.CARREGADO);
        }

        /// <summary>
        /// Runs on the worker thread. It snapshots the form inputs into fields and then hands off
        /// to ProcessaSHP.
        /// </summary>
        private void Processa(BackgroundWorker worker, DoWorkEventArgs e)
        {
            string valor_minimo = txtMin.Text;
            if (!string.IsNullOrEmpty(valor_minimo))
            {
                double v = 0.0;
                // When parsing fails, TryParse sets v to 0, so a non-empty box holding text such
                // as "abc" becomes a bound of 0 rather than no bound.
                double.TryParse(valor_minimo, out v);
                _minimo = v;
            }
            else
            {
                _minimo = null;
            }

            string valor_maximo = txtMax.Text;
            if (!string.IsNullOrEmpty(valor_maximo))
            {
                double v = 0.0;
                double.TryParse(valor_maximo, out v);
                _maximo = v;
            }
            else
            {
                _maximo = null;
            }

            // The list is rebuilt on every run, so unchecking columns between runs changes which
            // attributes are kept.
            _LCampos.Clear();
            for (int i = 0; i < tree.Nodes.Count; i++)
            {
                if (tree.Nodes[i].Checked)
                {
                    _LCampos.Add(tree.Nodes[i].Text);
                }
            }

            string shp_entrada = _shapefile;

            string shp_saida = ProcessaSHP(shp_entrada, worker, e);
            if (shp_saida != null)
            {
                this.Invoke(new Action(() => status.Text = shp_saida));
            }
            Botoes(Processamento.LIBERADO);
        }

        /// <summary>
        /// Every change goes through each control's Invoke, so this works both from the worker
        /// thread and from UI handlers such as btnStop_Click.
        /// </summary>
        private void Botoes(Processamento tipo)
        {
            if (tipo == Processamento.BLOQUEADO)
            {
                ckbAtt.Invoke(
                    new Action(() =>
                    {
                        ckbAtt.Enabled = false;
                    })
                );
                ckb2D.Invoke(
                    new Action(() =>
                    {
                        ckb2D.Enabled = false;
                    })
                );
                btnSHP.Invoke(
                    new Action(() =>
                    {
                        btnSHP.Enabled = false;
                    })
                );
                btnProcessa.Invoke(
                    new Action(() =>
                    {
                        btnProcessa.Enabled = false;
                    })
                );
                btnStop.Invoke(
                    new Action(() =>
                    {
                        btnStop.Enabled = true;
                    })
                );
                btnSair.Invoke(
                    new Action(() =>
                    {
                        btnSair.Enabled = false;
                    })
                );
                btnLer.Invoke(
                    new Action(() =>
                    {
                        btnLer.Enabled = false;
                    })
                );

                this.Invoke(
                    new Action(() =>
                    {
                        this.Cursor = Cursors.AppStarting;
                    })
                );

            }
            else if (tipo == Processamento.LIBERADO)
            {
                // LIBERADO leaves btnProcessa unchanged and enables ckb2D whatever the source's
                // coordinate type.
                ckbAtt.Invoke(
                    new Action(() =>
                    {
                        ckbAtt.Enabled = true;
                    })
                );
                ckb2D.Invoke(
                    new Action(() =>
                    {
                        ckb2D.Enabled = true;
                    })
                );
                btnSHP.Invoke(
                    new Action(() =>
                    {
                        btnSHP.Enabled = true;
                    })
                );

                btnStop.Invoke(
                    new Action(() =>
                    {
                        btnStop.Enabled = false;
                    })
                );
                btnSair.Invoke(
                    new Action(() =>
                    {
                        btnSair.Enabled = true;
                    })
                );
                btnLer.Invoke(
                    new Action(() =>
                    {
                        btnLer.Enabled = false;
                    })
                );

                this.Invoke(
                    new Action(() =>
                    {
                        this.Cursor = Cursors.Default;
                    })
                );
            }
            else if (tipo == Processamento.CARREGADO)
            {
                ckbAtt.Invoke(
                    new Action(() =>
                    {
                        ckbAtt.Enabled = true;
                    })
                );
                ckb2D.Invoke(
                    new Action(() =>
                    {
                        ckb2D.Enabled = true;
                    })
                );
                btnSHP.Invoke(
                    new Action(() =>
                    {
                        btnSHP.Enabled = true;
                    })
                );
                btnProcessa.Invoke(
                    new Action(() =>
                    {
                        btnProcessa.Enabled = true;
                    })
                );
                btnStop.Invoke(
                    new Action(() =>
                    {
                        btnStop.Enabled = false;
                    })
                );
                btnSair.Invoke(
                    new Action(() =>
                    {
                        btnSair.Enabled = true;
                    })
                );
                btnLer.Invoke(
                    new Action(() =>
                    {
                        btnLer.Enabled = false;
                    })
                );

                this.Invoke(
                    new Action(() =>
                    {
                        this.Cursor = Cursors.Default;
                    })
                );
            }


        }

        private void btnExec_Click(object sender, EventArgs e)
        {
            Botoes(Processamento.BLOQUEADO);
            // A disabled filter checkbox is forced off, so no "outside" set is built unless values
            // have been read.
            if (!ckbFiltra.Enabled)
            {
                ckbFiltra.Checked = false;
            }
            CancelaBackgroundSafe();

            // The argument string is what bgw_DoWork switches on.
            bgw.RunWorkerAsync("Processa");

        }

        private void btnSHP_Click(object sender, EventArgs e)
        {
            OpenFileDialog openShp = new OpenFileDialog();
            openShp.Filter = "Shapes |*.shp";
            openShp.Title = I18n.TXT("@SHP_CLEAN_Shape_Browse");
            openShp.Multiselect = false;

            // Cancelling the dialog keeps an already chosen file. Only with no earlier file are
            // the name box cleared and processing disabled.
            if (openShp.ShowDialog() == DialogResult.Cancel)
            {
                if (string.IsNullOrEmpty(_shapefile))
                {
                    txtSHP.Text = string.Empty;
                    btnProcessa.Enabled = false;
                }
                return;
            }

            _shapefile = openShp.FileName;
            FileInfo info = new FileInfo(_shapefile);
            txtSHP.Text = info.Name;
            // Range boxes from the previous file are cleared, because the new file's fields may
            // differ.
            txtMin.Text = "";
            txtMax.Text = "";

            BuscaAttList(_shapefile);
            pbrImport.Value = 0;
        }

        private void btnSair_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }

        private void tree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            // A selected field must stay checked. Unchecking it clears the selection and disables
            // processing until another field is selected.
            if ((e.Node.Checked == false) && (e.Node.IsSelected == true))
            {
                tree.SelectedNode = null;
                btnProcessa.Enabled = false;
            }
        }

        private void tree_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // Selecting a node checks it, so the chosen field is among the kept columns. That is a
            // condition for ProcessaSHP to run range tests on it.
            if (e.Node.Checked == false)
            {
                e.Node.Checked = true;
            }
            btnProcessa.Enabled = true;
            btnLer.Enabled = true;
            txtMin.Enabled = true;
            txtMax.Enabled = true;
            // Filtering stays disabled until "Ler valores" confirms the field is numeric, and the
            // old range is cleared.
            ckbFiltra.Enabled = false;
            txtMin.Text = "";
            txtMax.Text = "";
            pbrImport.Value = 0;
        }

        private void btnLer_Click(object sender, EventArgs e)
        {
            txtMin.Text = "";
            txtMax.Text = "";
            Botoes(Processamento.BLOQUEADO);
            CancelaBackgroundSafe();

            bgw.RunWorkerAsync("LeValores");
            
        }

        private void ckbAtt_CheckedChanged(object sender, EventArgs e)
        {
            // With attributes off, every column is unchecked and the tree is locked, so the output
            // carries geometry only. The tree's enabled state is set inside the loop, so it
            // changes only when there is at least one node.
            if (ckbAtt.Checked == false)
            {
                btnProcessa.Enabled = true;
                btnLer.Enabled = false;
                txtMin.Enabled = false;
                txtMax.Enabled = false;
                txtMin.Text = "";
                txtMax.Text = "";
                pbrImport.Value = 0;

                foreach (TreeNode treeNode in tree.Nodes)
                {
                    tree.Enabled = false;
                    treeNode.Checked = false;
                }
            }
            else
            {
                // Turning attributes back on re-checks every column and disables processing until
                // a field is selected again.
                btnProcessa.Enabled = false;
                btnLer.Enabled = false;
                foreach (TreeNode treeNode in tree.Nodes)
                {
                    tree.Enabled = true;
                    treeNode.Checked = true;
                }
            }
        }
    }
}
