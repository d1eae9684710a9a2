/*
 * These Form1 methods read field data from a card, walk its shape layers with cursors and write
 * the results as shapefiles or text in the folder `_dirDados`. `PercorreSurvey` and
 * `PercorreBoundary_SWM` step through each shape, then each part, then each point. They hand the
 * coordinates, with field, farm and client names, to `CriaShapePontos_SWM` or `CriaShapeLimite`.
 * `InvestigaAplicacao` fills `treeViewChem` from log streams, and `PegaNodesSelecionados` turns
 * its checked children into `_LAplicacoes` entries. `CriaShapePonto` and `CriaShapeLinha` filter
 * coordinates, attach attributes or split runs, and save WGS1984 shapefiles. The geometry loops
 * poll `worker.CancellationPending` and set `e.Cancel`.
 */
using AGK_Translation_Loader;
using DotSpatial.Data;
using DotSpatial.Topology;
using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.Enums;
using RallaRia.VALVIDEX.Models.RCD.Log;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.VALVIDEX.ModelsImpl;
using RallaRia.VALVIDEX.ModelsImpl.Factories;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using RallaRia.RepresentationSystem;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace ImportaDados
{
	public partial class Form1 : Form
	{
		#region METODOS

		/// <summary>
		/// Gathers every point of every shape into one list and makes a single
		/// `CriaShapePontos_SWM` call. On cancellation each loop breaks only at its own check, so
		/// the loops unwind one level at a time. The points gathered so far are still passed on.
		/// </summary>
		private void PercorreSurvey(ISurfaceWaterManagementStream stream, int l,
			BackgroundWorker worker, DoWorkEventArgs e)
		{
			List<Coordinate> c = new List<Coordinate>();

			ISurveyData surveyStream = stream.SurveyData;
			ISpatialShapeLayer layer = surveyStream.ShapeLayer;

			// Rewinds the shape cursor so that `MoveToNextShape` starts from the first shape of
			// the layer.
			layer.ResetShapeCursor();

			while (layer.MoveToNextShape())
			{
				if (worker.CancellationPending)
				{
					e.Cancel = true;
					break;
				}

				DefinedTypeValue signalType = surveyStream.SignalType;
				ExtraiSinal(signalType);

				while (layer.CurrentShape.MoveToNextPart())
				{
					if (worker.CancellationPending)
					{
						e.Cancel = true;
						break;
					}

					while (layer.CurrentShape.CurrentPart.MoveToNextPoint())
					{
						if (worker.CancellationPending)
						{
							e.Cancel = true;
							break;
						}

						double X = layer.CurrentShape.CurrentPart.CurrentPoint.X.SourceValue;
						double Y = layer.CurrentShape.CurrentPart.CurrentPoint.Y.SourceValue;
						double Elev = ((ISpatialValueUomNumber)surveyStream.ElevationSpatialValue).Number.SourceValue;
						Elev = surveyStream.ElevationSpatialValue.Value.SourceValue;

						// Z is taken from the stream-level elevation, not from the point, so all
						// coordinates of one survey share the same elevation.
						c.Add(new Coordinate(X, Y, Elev));
					}
				}
			}
			CriaShapePontos_SWM(l, stream.Field.Name, stream.Field.Farm.Name, stream.Field.Farm.Client.Name,
				c);
		}

		/// <summary>
		/// Each part of each accepted shape becomes its own `CriaShapeLimite` call. `l` numbers the
		/// calls one after another and rises by one per part. Any exception ends the walk and asks
		/// the user whether to go on. Answering No writes "0" to `RETORNO.TXT` and ends the
		/// process. Answering Yes returns, keeping the parts already written.
		/// </summary>
		private void PercorreBoundary_SWM(IFieldImportExportStream stream, int l,
			BackgroundWorker worker, DoWorkEventArgs e)
		{
			List<Coordinate> c = new List<Coordinate>();

			try
			{
				IBoundary boundaryStream = stream.Boundary;

				ISpatialShapeLayer layer = boundaryStream.ShapeLayer;

				layer.ResetShapeCursor();

				string Tipo = "";
				string Nome = "";
				string Passavel = "";

				while (true && layer.MoveToNextShape())
				{
					if (worker.CancellationPending)
					{
						e.Cancel = true;
						break;
					}
					// The value in the ShapeType column picks the label. Any value other than the
					// four boundary kinds hits `continue`, so none of that shape's parts are
					// written.
					switch (boundaryStream.SpatialColumns[BoundaryColumnType.ShapeType].Value)
					{
						case (Int64)BoundaryType.Exterior:
							Tipo = "Exterior";
							break;

						case (Int64)BoundaryType.Interior:
							Tipo = "Interior";
							break;

						case (Int64)BoundaryType.HeadlandExterior:
							Tipo = "Headland Exterior";
							break;

						case (Int64)BoundaryType.HeadlandInterior:
							Tipo = "Headland Interior";
							break;

						default:
							continue;
					}

					layer.CurrentShape.ResetPartCursor();

					while (layer.CurrentShape.MoveToNextPart())
					{
						if (worker.CancellationPending)
						{
							e.Cancel = true;
							break;
						}

						// `Nome` and `Passavel` come from the last interior attribute whose ID
						// equals the Attribute column. They are declared outside the loops, so if
						// nothing matches they keep the previous part's values, or "" for the
						// first part.
						foreach (IBoundaryAttribute boundaryAttribute in boundaryStream.InteriorBoundaryAttributes)
						{
							if (worker.CancellationPending)
							{
								e.Cancel = true;
								break;
							}
							if (boundaryStream.SpatialColumns[BoundaryColumnType.Attribute].Value ==
								boundaryAttribute.ID)
							{
								Nome = boundaryAttribute.Name;

								if (boundaryAttribute.IsPassable)
								{
									Passavel = "Sim";
								}
								else
								{
									Passavel = "Não";
								}
							}
						}

						// Rewinds the point cursor before reading the part, so every point of the
						// part is read from its first point.
						layer.CurrentShape.CurrentPart.ResetPointCursor();

						while (layer.CurrentShape.CurrentPart.MoveToNextPoint())
						{
							if (worker.CancellationPending)
							{
								e.Cancel = true;
								break;
							}
							var X = layer.CurrentShape.CurrentPart.CurrentPoint.X.SourceValue;
							var Y = layer.CurrentShape.CurrentPart.CurrentPoint.Y.SourceValue;
							Coordinate coor = new Coordinate(X, Y);
							c.Add(coor);
						}
						// Each call gets only this part's points; the list is cleared after the
						// call so the next part starts empty.
						CriaShapeLimite(l, stream.Field.Name, stream.Field.Farm.Name, stream.Field.Farm.Client.Name, Tipo, Nome, Passavel, c);
						l++;
						c.Clear();
					}
				}
			}
			catch (Exception)
			{
				if (MessageBox.Show
						(
							I18n.TXT("@JD_IMP_Erro_Boundary1") + " " + stream.Alias + "\n" +
							I18n.TXT("@JD_IMP_Erro_Boundary2"),
							I18n.TXT("@JD_IMP_APPNAME"),
							MessageBoxButtons.YesNo,
							MessageBoxIcon.Warning) == DialogResult.No)
				{
					StreamWriter s2 = new StreamWriter(_dirDados + "\\RETORNO.TXT");
					s2.WriteLine("0");
					s2.Close();
					Environment.Exit(0);
				}
			}
		}

		private string ExtraiSinal(DefinedTypeValue signalType)
		{
			string sinal = "";

			if (signalType.ToString().Length > 12)
			{
				sinal = signalType.ToString().Substring(13);
			}

			switch (sinal)
			{
				case "NoDiff":
					sinal = I18n.TXT("@JD_IMP_SINAL_NoDiff");
					break;

				case "Unknow":
					sinal = I18n.TXT("@JD_IMP_SINAL_Unknow");
					break;

				case "UnknownDiff":
					sinal = I18n.TXT("@JD_IMP_SINAL_UnknownDiff");
					break;

				case "Digitized":
					sinal = I18n.TXT("@JD_IMP_SINAL_Digitized");
					break;

				case "WAAS":
					sinal = I18n.TXT("@JD_IMP_SINAL_WAAS");
					break;
			}

			return sinal;
		}

		/// <summary>
		/// Walks two levels of `treeViewChem`. Each checked child adds one `Aplicacao`, with the
		/// parent text as `talhao` and the child text as `chemical`. The checked state of the
		/// parent is ignored. `_LAplicacoes` is not cleared here, so repeated calls append again.
		/// </summary>
		private void PegaNodesSelecionados()
		{
			foreach (TreeNode nodPai in treeViewChem.Nodes)
			{
				foreach (TreeNode nodeFilho in nodPai.Nodes)
				{
					if (nodeFilho.Checked)
					{
						Aplicacao a = new Aplicacao();
						a.talhao = nodPai.Text;
						a.chemical = nodeFilho.Text;
						_LAplicacoes.Add(a);
					}
				}
			}
		}

		/// <summary>
		/// Opens the card at `txtCaminho` with the chosen profile and, for each alias in
		/// `lsbPexportar`, imports the log streams of that alias. It records the first chemical and
		/// chemical type of each block's setup. It then rebuilds the tree with one parent per alias
		/// and one child per distinct type and chemical.
		/// </summary>
		private void InvestigaAplicacao()
		{
			List<string> LChemicals = new List<string>();

			var gm = GS3ModelFactory.Create(txtCaminho.Text, _hostID, false);

			string perfil = "";
			// The combo box is read through Invoke, though this runs on the UI thread.
			cbxPerfil.Invoke(new Action(() => perfil = cbxPerfil.SelectedItem.ToString()));

			gm.SelectProfile(perfil);

			RcdCardModel jDCard = gm.CreateCardModel();

			for (int i = 0; i < lsbPexportar.Items.Count; i++)
			{
				foreach (var stream in jDCard
											.GetStreams(TargetStreamType.Log)
											.Where(s => s.Alias.Equals(lsbPexportar.Items[i].ToString())))
				{
					ILogStream logStream = (ILogStream)stream;

					try
					{
						// A stream whose import throws is skipped and the next matching stream is
						// tried.
						logStream.Import();
					}
					catch { continue; }

					foreach (ILogBlock logBlock in logStream.LogBlocks)
					{
						ISetup setup = logBlock.ConfigBlock.Setup;

						if (setup.Chemicals.Count > 0)
						{
							string chem = setup.Chemicals[0].Name; //pega o primeiro produto
							string tipo = setup.ChemicalTypes[0].Name; //pega o tipo de aplicação
							// The '@' separates the alias from the label so the tree step can
							// split them apart again. For example, alias "T1", type "Herb" and
							// chemical "X" give "T1@Herb: X".
							string a = lsbPexportar.Items[i].ToString() + "@" + tipo + ": " + chem;
							LChemicals.Add(a);
						}
					}
				}
			}
			List<string> unico = new List<string>();
			// Blocks that repeat the same chemical collapse to one entry. The sort runs on the
			// whole string, so entries of one alias sit together and their children are added in
			// alphabetical order.
			unico = LChemicals.Distinct().ToList();
			unico.Sort();

			treeViewChem.Nodes.Clear();

			for (int i = 0; i < unico.Count; i++)
			{
				string iString = unico[i];
				char delimiter = '@';
				String[] substrings = iString.Split(delimiter);
				// The index of an existing parent with this alias, or -1, which makes a new
				// parent; a newly added parent is the last node, hence the index `Count - 1`.
				int retorno = NodeExiste(substrings[0]);
				if (retorno == -1)
				{
					treeViewChem.Nodes.Add(substrings[0]);
					treeViewChem.Nodes[treeViewChem.Nodes.Count - 1].Nodes.Add(substrings[1]);
					treeViewChem.Nodes[treeViewChem.Nodes.Count - 1].Expand();
				}
				else
				{
					treeViewChem.Nodes[retorno].Nodes.Add(substrings[1]);
					treeViewChem.Nodes[retorno].Expand();
				}
			}
		}

		/// <summary>
		/// Linear search of the top-level nodes by exact, case-sensitive text; it returns the first
		/// match.
		/// </summary>
		private int NodeExiste(string texto)
		{
			for (int i = 0; i < treeViewChem.Nodes.Count; i++)
			{
				var node = treeViewChem.Nodes[i];
				if (texto == node.Text)
				{
					return i;
				}
			}
			return -1;
		}

		private static void SalvaLista(string ARQUIVO)
		{
			// Opens in append mode, so each call adds one line to `LTRANSFER.TXT` and creates the
			// file if it is missing.
			StreamWriter w2 = new StreamWriter(_dirDados + "\\LTRANSFER.TXT", true);
			w2.WriteLine(ARQUIVO);
			w2.Close();
		}

		/// <summary>
		/// Builds a point feature set with an elevation column; when `completo` is true it adds 18
		/// more columns. Only coordinates whose X and Y are both nonzero are kept. If none remain,
		/// `QtSemPontos` is raised and nothing is written. Otherwise it fills attributes,
		/// optionally swaps Z for one attribute chosen by `cota`, and saves the set under the next
		/// free Transfer number.
		/// </summary>
		private void CriaShapePonto(int num, List<Coordinate> vertices, List<string> propi, List<string> mapData, bool completo, int cota,
			BackgroundWorker worker, DoWorkEventArgs e)
		{
			Feature f = new Feature
			{
				ShapeType = ShapeType.PointZ
			};

			FeatureSet fs = new FeatureSet(FeatureType.Point);
			fs.CoordinateType = CoordinateType.Z; //coordenada tipo z
			fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Elevacao"), typeof(double)));

			if (completo)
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
				fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Umid_Col"), typeof(double)));
				fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Peso_Umido"), typeof(double)));
				fs.DataTable.Columns.Add(new DataColumn(I18n.TXT("@JD_IMP_ATT_Rendimento"), typeof(double)));
			}

			List<Coordinate> novo = new List<Coordinate>();
			for (int k = 0; k < vertices.Count; k++)
			{
				if (worker.CancellationPending)
				{
					e.Cancel = true;
					break;
				}
				if (vertices[k].X != 0 && vertices[k].Y != 0)
				{
					novo.Add(vertices[k]);
				}
			}

			if (novo.Count == 0)
			{
				QtSemPontos++; //quantidade de arquivos sem pontos
				return;
			}

			fs.Features.Add(novo);

			int ponteiro = 0;
			try
			{
				// `propi` holds records of 15 strings, and `i` steps one record at a time while
				// `ponteiro` moves one feature at a time. Offsets 0 to 14 fill the columns in the
				// order they were added, from direction to consumption. The loop stops once every
				// feature has been visited.
				for (int i = 0; i < (propi.Count - 1) * 15; i += 15)
				{
					if (worker.CancellationPending)
					{
						e.Cancel = true;
						break;
					}

					fs.Features[ponteiro].DataRow.BeginEdit();
					fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Elevacao")] = novo[ponteiro].Z;

					if (completo)
					{
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Direcao")] = Convert.ToDouble(propi[i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Delta")] = Convert.ToDouble(propi[1 + i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Erro_HGPS")] = Convert.ToDouble(propi[2 + i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Erro_VGPS")] = Convert.ToDouble(propi[3 + i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Tipo_Sinal")] = propi[4 + i];
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Hora")] = propi[5 + i];
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Ar")] = Convert.ToDouble(propi[6 + i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Temp_Ar")] = Convert.ToDouble(propi[7 + i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Vel_Vento")] = Convert.ToDouble(propi[8 + i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Temp_Solo")] = Convert.ToDouble(propi[9 + i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Dir_Vento")] = propi[10 + i];
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Clima")] = propi[11 + i];
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Solo")] = propi[12 + i];
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Vel_Veic")] = Convert.ToDouble(propi[13 + i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Consumo")] = Convert.ToDouble(propi[14 + i]);
					}
					fs.Features[ponteiro].DataRow.EndEdit();

					// `cota` picks the source of the first coordinate's Z. A value of 0 keeps the
					// elevation. Values 1 to 9 take record offsets 1, 2, 3, 5, 6, 7, 8, 12 and 13;
					// for example, `cota` 5 reads offset 6. Values 10 to 12 are handled by the
					// `mapData` loop, and any other value leaves Z unchanged.
					switch (cota)
					{
						case 0://Cotas de Elevação
							fs.Features[ponteiro].Coordinates[0].Z = novo[ponteiro].Z;
							break;

						case 1://Cotas Tempo NMEA
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[1 + i]);
							break;

						case 2://Cotas Erro Horizontal
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[2 + i]);
							break;

						case 3://Cotas Erro Vertical
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[3 + i]);
							break;

						case 4://Cotas Hora
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[5 + i]);
							break;

						case 5://Cotas Umidade do Ar
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[6 + i]);
							break;

						case 6://Cotas Temperatura do Ar
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[7 + i]);
							break;

						case 7://Cotas Velocidade do Vento
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[8 + i]);
							break;

						case 8://Cotas Umidade do Solo
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[12 + i]);
							break;

						case 9://Cotas Velocidade do Veículo
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(propi[13 + i]);
							break;
					}
					ponteiro++;

					if (ponteiro == fs.Features.Count) { break; }
				}
				ponteiro = 0;
				// `mapData` holds triples, one per feature: offset 0 fills `Umid_Col`, offset 1
				// `Peso_Umido` and offset 2 `Rendimento`. The loop starts again from the first
				// feature.
				for (int i = 0; i < (mapData.Count - 1) * 3; i += 3)
				{
					if (worker.CancellationPending)
					{
						e.Cancel = true;
						break;
					}

					if (i == mapData.Count) { break; }

					fs.Features[ponteiro].DataRow.BeginEdit();
					if (completo)
					{
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Umid_Col")] = Convert.ToDouble(mapData[i]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Peso_Umido")] = Convert.ToDouble(mapData[i + 1]);
						fs.Features[ponteiro].DataRow[I18n.TXT("@JD_IMP_ATT_Rendimento")] = Convert.ToDouble(mapData[i + 2]);
					}
					fs.Features[ponteiro].DataRow.EndEdit();

					switch (cota)
					{
						case 10://umidade da colheita
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(mapData[i]);

							break;

						case 11://peso úmido
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(mapData[i + 1]);

							break;

						case 12://Rendimento
							fs.Features[ponteiro].Coordinates[0].Z = Convert.ToDouble(mapData[i + 2]);

							break;
					}
					ponteiro++;

					if (ponteiro == fs.Features.Count) { break; }
				}
			}
			catch (Exception e5)
			{
				// The error is only shown. Execution falls through to the save, so rows filled
				// before the failure are still written.
				MessageBox.Show(e5.ToString());
			}
			if (fs.Features.Count > 0)
			{
				// The `num` argument is replaced by the count of `*Transfer*.shp` files plus one.
				// This pattern also matches the "Transfer " line files written by
				// `CriaShapeLinha`. The number is padded to three digits: 7 becomes "007", 42
				// becomes "042" and 123 stays "123".
				num = Directory.GetFiles(_dirDados, "*Transfer*.shp", SearchOption.TopDirectoryOnly).Length + 1;

				string numZeros;

				if (num < 10)
				{
					numZeros = "00" + num;
				}
				else if (num > 9 && num < 100)
				{
					numZeros = "0" + num;
				}
				else
				{
					numZeros = "" + num;
				}

				string sFilename = _dirDados + "\\Transfer_" + numZeros + ".shp";
				fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984;
				fs.SaveAs(sFilename, true);
			}
		}

		/// <summary>
		/// Splits the vertex list into runs and writes each run as its own line shapefile.
		/// `vertices` must not be empty, since `vertices[0]` is read before the loop.
		/// </summary>
		private static void CriaShapeLinha(int num, List<Coordinate> vertices, List<string> propi, bool completo, string dLimite,
			BackgroundWorker worker, DoWorkEventArgs e)
		{
			List<List<Coordinate>> lPontos = new List<List<Coordinate>>(); //LISTA COM LISTA DE PONTOS POR LINHA
			List<Coordinate> lsLinha = new List<Coordinate>();

			Coordinate vAntes = new Coordinate();
			vAntes = vertices[0];
			for (int j = 0; j < vertices.Count; j++)
			{
				if (worker.CancellationPending)
				{
					e.Cancel = true;
					break;
				}
				// A (0,0) vertex closes the current run without being added. `vAntes` still
				// becomes that vertex, so the next vertex is measured against the origin.
				if (vertices[j].X == 0 && vertices[j].Y == 0)
				{
					if (lsLinha.Count > 0)
					{
						lPontos.Add(lsLinha);
						lsLinha = new List<Coordinate>();
					}
				}
				else
				{
					// The gap is the coordinate distance times 100000 times 1.09886081, compared
					// with `dLimite` read as a double. For example, a gap of 0.0001 gives about
					// 10.99, which is kept when `dLimite` is "15". A vertex at or over the limit
					// closes the run and is itself dropped. The first vertex has a gap of 0, so it
					// is kept whenever `dLimite` is positive.
					if (((vAntes.Distance(vertices[j]) * (100000)) * 1.09886081) < Convert.ToDouble(dLimite))
					{
						lsLinha.Add(vertices[j]);
					}
					else
					{
						if (lsLinha.Count > 0)
						{
							lPontos.Add(lsLinha);
						}
						lsLinha = new List<Coordinate>();
					}
				}

				//esse vAntes seria com base na distância entre o ponto anterior e o ponto atual
				vAntes = vertices[j];
			}

			if (lsLinha.Count > 0)
			{
				lPontos.Add(lsLinha);
			}

			//tem linhas com 2 ou mais pontos
			if (lPontos.Count > 0)
			{
				// One file per run, named from the current time plus the run index `m`. A failed
				// save is swallowed, and the loop moves on to the next run. Cancellation here
				// returns at once.
				for (int m = 0; m < lPontos.Count; m++)
				{
					if (worker.CancellationPending)
					{
						e.Cancel = true;
						return;
					}
					try
					{
						if (lPontos[m].Count > 0)
						{
							var f = new Feature(new LineString(lPontos[m]));
							FeatureSet fs = new FeatureSet(f.FeatureType);
							fs.Features.Add(f);
							// Each line gets its own file, named from the 24-hour clock down to
							// ten-thousandths of a second, followed by the line's index.
							string sFilename = _dirDados + "\\Transfer " +
											DateTime.Now.ToString("yyy-MM-dd-HH-mm-ss-ffff") + "-" + m + ".shp";
							fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984;
							fs.SaveAs(sFilename, false);
						}
					}
					catch (Exception)
					{
					}
				}
			}
			else
			{
				try
				{
					// Reached when no run was kept, for example when every vertex is (0,0). The
					// whole original list is then written as a single line, named by time only.
					// Any failure is swallowed.
					Feature f = new Feature(new LineString(vertices));
					FeatureSet fs = new FeatureSet(f.FeatureType);
					fs.Features.Add(f);
					string sFilename = _dirDados + "\\Transfer " + DateTime.Now.ToString("yyy-MM-dd-HH-mm-ss-ffff") +
									".shp";
					fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984;
					fs.SaveAs(sFilename, false);
				}
				catch (Exception)
				{
				}
			}
		}

		#endregion METODOS
	}
}
