/*
 * Exports field data for a selected guidance platform. It runs as background work, reads choices
 * from the form, builds a platform-specific export container by radio button, and loads a JSON
 * list of fields. For each field it registers the client, farm and field, then adds adaptive
 * curves, AB curves, AB lines, headlands, boundaries and flags to streams before handing them to
 * exportar. A failure in one part shows a message and drops only that part or that field; a
 * failure in the whole run releases the drive and exits. Progress and messages go to the UI
 * through Invoke.
 */
using AGK_Translation_Loader;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;
using Teltano.FieldData;
using Teltano.Utils;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.RepresentationSystem;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.ModelsImpl.Factories;
using RallaRia.VALVIDEX.Models.RCD.Common;
using DotSpatial.Data;
using DotSpatial.Topology;
using Coordinate = DotSpatial.Topology.Coordinate;
using IFeatureSet = DotSpatial.Data.IFeatureSet;
using Point = Teltano.FieldData.Point;
using Field = Teltano.FieldData.Field;
using FeatureType = DotSpatial.Topology.FeatureType;
using Polygon = DotSpatial.Topology.Polygon;
using RallaRia.UnitSystem;

namespace ExportaDados
{
	public partial class frmExportar : System.Windows.Forms.Form
	{
		#region Private Functions

		private void exporta(BackgroundWorker worker, DoWorkEventArgs e)
		{
			// Checked before any work so a cancel that is already pending does nothing; e.Cancel
			// tells the worker's completion handler the run was cancelled rather than finished.
			if (worker.CancellationPending)
			{
				e.Cancel = true;
				return;
			}

			int setupIndex = -1;
			// The combo box belongs to the UI thread, so its index is read through Invoke into a
			// local variable.
			cbxSetup.Invoke(new Action(() =>
			{
				setupIndex = this.cbxSetup.SelectedIndex;
			}));

			// A missing profile, missing path or no setup ends the method with a message; e.Cancel
			// is not set, so the worker finishes as if it had run normally.
			if (this.txtPerfil.Text == "" || this.txtCaminho.Text == "" || setupIndex == -1)
			{
				MessageBox.Show(I18n.TXT("@JD_EXP_Erro_1"));
				return;
			}

			// Receives whatever DetectaSetupExistente returns for the chosen platform and is
			// passed to CarregaSetup to read setups already on the drive.
			string driveLetter = "";

			ISetupStream SetupInterface = null;

			// Create compilot export container and get setups from existing container
			montaDrive();

			// Built only after montaDrive has run, because it reads auxDrive; for example auxDrive
			// 'E' gives the root "E:\".
			string driveRoot = auxDrive.ToString() + ":\\";

			// Declared dynamic because each factory returns a different container type; every
			// member called on it later is resolved at run time. If no radio button is checked, it
			// and SetupInterface stay null.
			dynamic exportContainer = null;
			if (this.rdbGreenStar.Checked)
			{
				// The GreenStar and SDU branches search the same profile path and both create a
				// profile, but use different factories.
				driveLetter = this.DetectaSetupExistente(Path.Combine("GS3_2630", this.txtPerfil.Text, @"RCD\VALVIDEX"));
				exportContainer = GS3ModelFactory.Create(driveRoot, _hostID, true, false);
				exportContainer.CreateProfile(this.txtPerfil.Text.Trim());
				SetupInterface = (ISetupStream)CarregaSetup(exportContainer, driveLetter);
			}
			else if (this.rdbGS2.Checked)
			{
				// The GS2 branch searches only the RCD folder and, unlike the other branches,
				// creates no profile.
				driveLetter = this.DetectaSetupExistente(@"RCD");
				exportContainer = GS2ModelFactory.Create(driveRoot, _hostID, true, false);
				SetupInterface = (ISetupStream)CarregaSetup(exportContainer, driveLetter);
			}
			else if (rdbGS21800.Checked)
			{
				driveLetter = this.DetectaSetupExistente(Path.Combine("GS2_1800", this.txtPerfil.Text, @"RCD"));
				exportContainer = GS3BModelFactory.Create(driveRoot, _hostID, true, false);
				exportContainer.CreateProfile(this.txtPerfil.Text.Trim());
				SetupInterface = (ISetupStream)CarregaSetup(exportContainer, driveLetter);
			}
			else if (this.rdbSDU.Checked)
			{
				driveLetter = this.DetectaSetupExistente(Path.Combine("GS3_2630", this.txtPerfil.Text, @"RCD\VALVIDEX"));
				exportContainer = CommandCenterModelFactory.Create(driveRoot, _hostID, true, false);
				exportContainer.CreateProfile(this.txtPerfil.Text.Trim());
				SetupInterface = (ISetupStream)CarregaSetup(exportContainer, driveLetter);
			}

			try
			{
				// Defaults to agkexport.json in the export folder when no file name was set.
				if (string.IsNullOrEmpty(jsonFile))
				{
					jsonFile = _pathExport + @"\agkexport.json";
				}
				
				// A missing or malformed file throws here and is handled by the outer catch, which
				// releases the drive and exits.
				List<Field> LFields = JsonConvert.DeserializeObject<List<Field>>(File.ReadAllText(jsonFile));
				// Maximum is set to the number of fields, so each exported field moves the bar one
				// step.
				pbrExport.Invoke(new Action(() =>
				{
					// Atualiza a progress bar de acordo com o número de talhoes
					pbrExport.Value = 0;
					pbrExport.Minimum = 0;
					pbrExport.Maximum = LFields.Count;
				}));
				for (int i = 0; i < LFields.Count; i++)
				{
					Field f = LFields[i];

					string cliente = f.ClientName;
					string fazenda = f.FarmName;
					string talhao = f.FieldName;

					// Identifies the field in every error message below.
					string linkTalhao = "[" + cliente + "]-[" + fazenda + "]-[" + talhao + "]";

					// The non-short-circuit | still tests all three names; a field missing any of
					// them is skipped without moving the progress bar.
					if (String.IsNullOrEmpty(cliente) | String.IsNullOrEmpty(fazenda) | String.IsNullOrEmpty(talhao))
						continue;

					// Prepare to create field
					int fieldIndex = -1;
					bool ok = false;

					//esse método retorna setup interface. 
					SetupInterface = (ISetupStream)CriaCFT(exportContainer, SetupInterface, cliente, fazenda, talhao, out fieldIndex);

					// fieldIndex comes from CriaCFT as an out value, and -1 means no field entry
					// was made. CriaCFT also returns the setup used by every later field, so each
					// field builds on the previous one.
					if (fieldIndex != -1)
					{
						ok = true;
					}

					if (ok == false)
					{
						MessageBox.Show(I18n.TXT("@JD_EXP_Erro_2"));
						continue;
					}

					// Initialize stream
					bool WithAdaptives = false;
					bool WithHeadland = false;
					bool novoHeadland = false;
					bool novoBoundary = false;
					bool WithHeadlandInternal = false;
					bool WithAbLines = false;
					bool WithAbCurves = false;
					bool WithFlags = false;

					// The null-conditional yields null for a missing list, and null > 0 is false,
					// so a missing list counts as empty.
					if (f.Adaptives?.Count > 0) { WithAdaptives = true; }
					if (f.ABLines?.Count > 0) { WithAbLines = true; }
					if (f.ABCurves?.Count > 0) { WithAbCurves = true; }
					if (f.Flags?.Count > 0) { WithFlags = true; }

					List<Boundary> fieldBoundaryOut = new List<Boundary>();
					List<Boundary> fieldBoundaryOut2 = new List<Boundary>();
					List<Headland> HeadlandOut = new List<Headland>();
					List<Headland> HeadlandOut2 = new List<Headland>();

					// Headlands and internal boundaries are only looked at when at least one
					// external boundary exists.
					fieldBoundaryOut = f.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.EXTERNAL).ToList() ?? new List<Boundary>();

					if (fieldBoundaryOut.Count > 0)
					{
						WithHeadland = true;

						HeadlandOut = f.Headlands?.Where(x => x.Type == Boundary.BoundaryType.EXTERNAL).ToList() ?? new List<Headland>();

						if (HeadlandOut.Count > 0)
						{
							novoHeadland = true;
						}

						// Internal headlands are only searched for when internal boundaries exist.
						fieldBoundaryOut2 = f.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.INTERNAL).ToList() ?? new List<Boundary>();
						
						if (fieldBoundaryOut2.Count > 0)
						{
							novoBoundary = true;
							HeadlandOut2 = f.Headlands?.Where(x => x.Type == Boundary.BoundaryType.INTERNAL).ToList() ?? new List<Headland>();
							
							if (HeadlandOut2.Count > 0)
							{
								WithHeadlandInternal = true;
							}
						}
					}

					// Always true in this method; passed to CreateHeadlands and every CriaBoundary
					// call.
					bool novo = true;
					// Placeholder bounds for the first MBR; replaced by the adaptive curve origin
					// or the external boundary extent when those exist.
					double x1 = 1;
					double y1 = 1;
					double x2 = 1;
					double y2 = 1;

					// eixoA holds the internal headland offset and eixoB the external one.
					double eixoA = 0;
					double eixoB = 0;

					if (novoHeadland)
					{
						eixoB = HeadlandOut[0].Offset;
					}

					// When both headland kinds exist, the internal offset must match the external
					// one. For example, external 10 and internal 12 gives a warning showing "(10)"
					// and eixoA becomes 10. Any exception drops the internal headlands for this
					// field.
					if (WithHeadlandInternal)
					{
						try
						{
							eixoA = HeadlandOut2[0].Offset;
							if (novoHeadland && (eixoA != eixoB))
							{
								MessageBox.Show(I18n.TXT("@JD_EXP_Erro_OFFSET2") + " (" + eixoB.ToString() + ")", I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
								eixoA = eixoB;
							}
						}
						catch
						{
							MessageBox.Show(I18n.TXT("@JD_EXP_Erro_OFFSET1"), I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							WithHeadlandInternal = false;
						}
					}

					IFieldImportExportStream fieldStream = null;
					try
					{
						// If the field stream cannot be made, the whole field is skipped and the
						// progress bar does not move.
						fieldStream = exportContainer.CreateFieldImportExportStream(SetupInterface.Setup.Fields[fieldIndex]);
					}
					catch
					{
						MessageBox.Show(I18n.TXT("@JD_EXP_Erro_STREAM") + ":\n\n" + linkTalhao, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						continue;
					}

					// Create UOM
					VariableNumber northing = CreateVariableNumber(127, "cm", 0);
					// Both units are centimetres with value 0; this pair is shared by every curve
					// and line built for the field.
					VariableNumber easting = CreateVariableNumber(128, "cm", 0);

					// Define ItemMBR + Curved
					IMBR itemMbr = null;

					// The arguments are max Y, min Y, max X, min X, the same order used for the AB
					// curve envelope below.
					try { itemMbr = exportContainer.CreateMBR(y2, y1, x2, x1); }
					catch
					{
						MessageBox.Show(I18n.TXT("@JD_EXP_Erro_MBR3") + ":\n\n" + fieldStream.Alias, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						continue;
					}

					// The origin that later point coordinates are made relative to.
					double eastingTrans = y2;
					double northingTrans = x2;

					// This one-slot array is only written to the stream when adaptives exist;
					// otherwise it is rebuilt per group below.
					ICurvedTrackLine[] Curved = new ICurvedTrackLine[1];
					IFieldABCurveStream fieldStream2;
					List<IABCurve> AbCurveArray;
					List<IABLine> AbLineArray;
					IList<IHeadlandGroup> HeadlandArray2;

					// ADAPTIVE
					if (WithAdaptives)
					{
						// agrupa as curvas por Group e faz a curvedTrackLine, que são os dados da gleba.
						var AdaptivesList = f.Adaptives.GroupBy(x => x.Group).ToList();
						// One curved track line per distinct Group value. Unnamed groups are
						// called the generic curve name when there is a single group, or the gleba
						// name plus the group key otherwise.
						Curved = new ICurvedTrackLine[AdaptivesList.Count];
						for (int j = 0; j < AdaptivesList.Count; j++)
						{
							if (worker.CancellationPending)
							{
								e.Cancel = true;
								return;
							}

							var Curva = AdaptivesList[j];
							string Grupo = Curva.Key;
							List<AdaptiveCurve> crvs = Curva.ToList();
							string nome = crvs.FindMostCommonName();
							if (string.IsNullOrEmpty(nome))
							{
								if (AdaptivesList.Count == 1)
									nome = I18n.TXT("@JD_EXP_CURVA");
								else
									nome = I18n.TXT("@JD_EXP_GLEBA") + " " + Grupo;
							}
							try
							{
								AdaptiveCurve curva = crvs[0];

								// All four bounds are set to the first point of the group's first
								// curve, so the MBR and origin collapse to that point and every
								// later point is stored relative to it.
								x1 = curva.Points[0].X;
								y1 = curva.Points[0].Y;
								x2 = curva.Points[0].X;
								y2 = curva.Points[0].Y;
								eastingTrans = y2;
								northingTrans = x2;

								itemMbr = exportContainer.CreateMBR(y2, y1, x2, x1);
								Curved[j] = exportContainer.CreateCurvedTrackLine(itemMbr, exportContainer.CreateSpatialPoint(x2, y2), northing, easting, nome);

								List<Point> LPts = new List<Point>();
								// A marker point at relative (0,0) with Z 999.9 starts the list;
								// points carry Z 1 and each curve ends by repeating its last point
								// with Z 999.9. For example, two curves of 3 points each give
								// 1+3+1+3+1 = 9 points.
								LPts.Add(new Point(curva.Points[0].X - northingTrans, curva.Points[0].Y - eastingTrans, 999.9));

								// Inclui coodenadas dos pontos
								for (int crv = 0; crv < crvs.Count; crv++)
								{
									if (worker.CancellationPending)
									{
										e.Cancel = true;
										return;
									}

									AdaptiveCurve crvA = crvs[crv];

									if (worker.CancellationPending)
									{
										e.Cancel = true;
										return;
									}

									List<Point> crvP = null;
									if (ckbSegmenta.Checked)
									{
										// With the segment box checked, each curve's points are
										// thinned by Espacamento_Minimo before being added.
										crvP = Teltano.FieldData.PointExtension.Espacamento_Minimo(crvA.Points, 0.0001649);
									}
									else
									{
										crvP = crvA.Points;
									}

									int v = 0;
									foreach (Point crvT in crvP)
									{
										if (worker.CancellationPending)
										{
											e.Cancel = true;
											return;
										}
										LPts.Add(new Point(crvT.X - northingTrans, crvT.Y - eastingTrans, 1));
										v++;
									}

									// v counts the points just added, so crvP[v - 1] is the
									// curve's last point. An empty curve throws here and the catch
									// below reports it and moves on to the next group.
									LPts.Add(new Point(crvP[v - 1].X - northingTrans, crvP[v - 1].Y - eastingTrans, 999.9));
								}
								// Writes the collected relative points into this group's track
								// line; it receives the worker and e so it can honour a cancel
								// too.
								CriaValoresNaLinha(Curved[j], LPts, worker, e);
							}
							catch (Exception ex)
							{
								MessageBox.Show(I18n.TXT("@JD_EXP_Erro_ADA2") + ":\n\n" + linkTalhao + "\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							}
						}
					}

					// Stays null unless AB curves are exported; it is passed to exportar either
					// way.
					fieldStream2 = null;

					// ABCURVES (B2B)
					AbCurveArray = new List<IABCurve>();
					if (WithAbCurves)
					{
						try
						{
							// The first point of each AB curve becomes its origin, and the last
							// point is the B end used for the heading.
							fieldStream2 = exportContainer.CreateFieldABCurveStream(SetupInterface.Setup.Fields[fieldIndex]);
							int j = 0;
							long count;
							foreach (Teltano.FieldData.ABCurve abc in f.ABCurves)
							{
								if (worker.CancellationPending)
								{
									e.Cancel = true;
									return;
								}

								j++;
								count = abc.Points.Count;
								northingTrans = abc.Points[0].X;
								eastingTrans = abc.Points[0].Y;

								double northingTrans2 = abc.Points.LastOrDefault().X;
								double eastingTrans2 = abc.Points.LastOrDefault().Y;

								// Include coodenadas dos pontos
								List<Point> LPts = new List<Point>();
								// The list starts with (0,0) marked 999.9, the first point also
								// lands at (0,0), and the list ends with (-999.9,-999.9,999.9).
								LPts.Add(new Point(abc.Points[0].X - northingTrans, abc.Points[0].Y - eastingTrans, 999.9));
								int k = 0;
								double grau = 0;
								double ultimoGrau = -1;
								foreach (Point pt in abc.Points)
								{
									if (worker.CancellationPending)
									{
										e.Cancel = true;
										return;
									}

									if (k >= 1)
									{
										Point ptOri = new Point(abc.Points[k - 1].X, abc.Points[k - 1].Y);
										double xOrg = ptOri.X - northingTrans;
										double yOrg = ptOri.Y - eastingTrans;
										Point ptDes = new Point(pt.X - northingTrans, pt.Y - eastingTrans);
										double xDes = ptDes.X;
										double yDes = ptDes.Y;
										// The segment direction in degrees, from the arctangent of
										// the slope times 180/π, rounded to 6 places. A point gets
										// Z 1 when the direction differs from the previous segment
										// and Z 0 when it does not. For (0,0),(1,1),(2,2): the
										// first point gets 1 (0 vs -1), the second gets 1 (45 vs
										// 0), and the third gets 0 (45 vs 45). Repeated points
										// make NaN, which never equals itself, so they get 1.
										double grauAtu = Math.Atan((yDes - yOrg) / (xDes - xOrg)) * 57.29577951308232;
										ultimoGrau = Math.Round(grau, 6);
										grau = Math.Round(grauAtu, 6);
									}

									if (grau != ultimoGrau)
									{
										LPts.Add(new Point(pt.X - northingTrans, pt.Y - eastingTrans, 1));
									}
									else
									{
										LPts.Add(new Point(pt.X - northingTrans, pt.Y - eastingTrans, 0));
									}

									k++;
								}
								LPts.Add(new Point(-999.9, -999.9, 999.9));
								// The envelope uses absolute coordinates, so the curve's MBR is
								// not shifted by the origin.
								Teltano.FieldData.PointExtension.GetEnvelope(abc.Points, out Point min, out Point max);

								IMBR mbr = null;
								mbr = exportContainer.CreateMBR(max.Y, min.Y, max.X, min.X);
								// The stored heading is the one TeltanoMath.Heading gives from the
								// first point to the last.
								double headingAB = 0;
								headingAB = abc.Heading;
								headingAB = TeltanoMath.Heading(northingTrans, eastingTrans, northingTrans2, eastingTrans2);

								VariableNumber headingA = CreateVariableNumber(73, "arcdeg", headingAB);

								ISpatialPoint pntA = exportContainer.CreateSpatialPoint(northingTrans, eastingTrans);
								ISpatialPoint pntB = exportContainer.CreateSpatialPoint(northingTrans2, eastingTrans2);

								// Default names count from 1 in the order of the input; a
								// non-empty name in the data takes precedence.
								string nome = I18n.TXT("@JD_EXP_CURVA") + " AB" + j.ToString();
								string nome_local = abc.Name;
								if (!string.IsNullOrEmpty(nome_local))
								{
									nome = nome_local;
								}

								IABCurve AbCurve = exportContainer.CreateABCurve(nome, pntA, pntB, mbr, headingA, northing, easting);
								AbCurve.GeometryType = RallaRia.VALVIDEX.Models.RCD.Enums.GeometryType.Polygon;
								// Set to the raw number of input points, not the length of the
								// marked list.
								AbCurve.NumberOfSegments = count;

								// Configuracao de escala (Slope)
								var ps = RallaRia.UnitSystem.UnitSystemManager.Instance.UnitOfMeasures["arcdeg"];

								DefShapeLayerBase ShapeLayer = null;
								ShapeLayer = new DefPointShapeLayer(ps, ps);
								// Each Slope.Value follows the point just added. The layer begins
								// with four fixed points, two (0,0) and two (-999.9,-999.9), each
								// valued 999.9, followed by every marked point valued with its Z.
								AbCurve.Slope = ShapeLayer.AddSpatialValueDouble();

								//adiciona um ponto vazio no comeco
								ShapeLayer.NewShape().NewPart().NewPoint().SetXY(0.0, 0.0);
								AbCurve.Slope.Value = 999.9;

								//define eof
								ShapeLayer.NewShape().NewPart().NewPoint().SetXY(-999.9, -999.9);
								AbCurve.Slope.Value = 999.9;

								//off point
								ShapeLayer.NewShape().NewPart().NewPoint().SetXY(0, 0);
								AbCurve.Slope.Value = 999.9;

								//definenovamente eof
								ShapeLayer.NewShape().NewPart().NewPoint().SetXY(-999.9, -999.9);
								AbCurve.Slope.Value = 999.9;

								//loop dos pontis comuns
								for (int c = 0; c < LPts.Count; c++)
								{
									if (worker.CancellationPending)
									{
										e.Cancel = true;
										return;
									}

									ShapeLayer.NewShape().NewPart().NewPoint().SetXY(LPts[c].X, LPts[c].Y);
									AbCurve.Slope.Value = Convert.ToDouble(LPts[c].Z);
								}

								AbCurve.ShapeLayer = (RallaRia.VALVIDEX.SpatialTools.Interfaces.ISpatialShapeLayer)ShapeLayer;

								// Associa linetype
								RallaRia.VALVIDEX.Models.RCD.Spatial.ITramLineAttribute tramAttribute = null;
								tramAttribute = exportContainer.CreateTramLineAttribute(5, 10);
								AbCurve.TramLineAttribute = tramAttribute;

								AbCurveArray.Add(AbCurve);
							}

							// Curves are attached only after all of them succeed; an exception in
							// any curve drops all of the field's AB curves.
							fieldStream2.ABCurves = AbCurveArray;
						}
						catch (Exception ex)
						{
							MessageBox.Show(I18n.TXT("@JD_EXP_Erro_CAB3")
								+ ":\n\n" + linkTalhao + "\n\n"
								+ ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							WithAbCurves = false;
						}
					}

					// ABLINES (AB - Retas)
					AbLineArray = new List<IABLine>();
					if (WithAbLines)
					{
						try
						{
							int j = 0;
							VariableNumber heading = null;

							// One defined type is made and shared by every AB line of the field.
							var def = CreateDefinedType(1005, 5014);
							foreach (Teltano.FieldData.ABLine ab in f.ABLines)
							{
								if (worker.CancellationPending)
								{
									e.Cancel = true;
									return;
								}

								j++;

								// Valores de A e B
								double aEasting = ab.A.X;
								double aNorthing = ab.A.Y;

								double bEasting = ab.B.X;
								double bNorthing = ab.B.Y;

								IAPoint aPoint1 = exportContainer.CreateAPoint((double)aEasting, (double)aNorthing);
								IBPoint bPoint1 = exportContainer.CreateBPoint((double)bEasting, (double)bNorthing);

								double Heading = Convert.ToDouble(ab.Heading);
								// The heading passed on is computed from A to B with
								// TeltanoMath.Heading.
								Heading = TeltanoMath.Heading(aEasting, aNorthing, bEasting, bNorthing);

								heading = CreateVariableNumber(3, "arcdeg", Heading);

								// Default names are the straight-track name plus a running number
								// from 1, replaced by the line's own name when present.
								string nome = I18n.TXT("@JD_EXP_PISTA_RETA") + "_" + j.ToString();
								string nome_local = ab.Name;
								if (!string.IsNullOrEmpty(nome_local))
								{
									nome = nome_local;
								}

								IABLine lin = exportContainer.CreateABLine(nome, aPoint1, bPoint1, def, heading, northing, easting);

								AbLineArray.Add(lin);
							}
						}
						catch (Exception ex)
						{
							MessageBox.Show(I18n.TXT("@JD_EXP_Erro_LAB3")
							 + ":\n\n" + linkTalhao + "\n\n"
							+ ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							WithAbLines = false;
						}
					}

					// HEADLAND
					HeadlandArray2 = null;
					// With internal headlands, groups are made from both offsets; otherwise from
					// the external offset alone. A failure clears the matching flag so no groups
					// are attached later.
					if (WithHeadlandInternal)
					{
						try
						{
							HeadlandArray2 = CreateHeadlands(exportContainer, novo, eixoB, eixoA);
						}
						catch (Exception ex)
						{
							MessageBox.Show(I18n.TXT("@JD_EXP_Erro_HBE3") + ":\n\n" + linkTalhao + "\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							WithHeadlandInternal = false;
						}
					}
					else if (novoHeadland)
					{
						try
						{
							HeadlandArray2 = CreateHeadlands(exportContainer, novo, eixoB);
						}
						catch (Exception ex)
						{
							MessageBox.Show(I18n.TXT("@JD_EXP_Erro_HBI3") + ":\n\n" + linkTalhao + "\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							novoHeadland = false;
						}
					}

					// Define CTs
					if (WithAdaptives)
					{
						fieldStream.CurvedTrackLines = Curved;
					}

					// Define AbLines
					if (WithAbLines)
					{
						fieldStream.ABLines = AbLineArray;
					}

					// Constroi areas
					// Calcula itemMbr da cerca
					if (fieldBoundaryOut.Count > 0)
					{
						// The boundary MBR spans every point of the external boundaries.
						List<Point> pontosCerca = fieldBoundaryOut.SelectMany(b => b.Points).ToList();
						// For example, external points with X from 2 to 8 and Y from 3 to 9 give
						// CreateMBR(9, 3, 8, 2). Without external boundaries the earlier MBR is
						// kept.
						x1 = pontosCerca.Min(q => q.X);
						y1 = pontosCerca.Min(q => q.Y);
						x2 = pontosCerca.Max(q => q.X);
						y2 = pontosCerca.Max(q => q.Y);

						itemMbr = null;
						itemMbr = exportContainer.CreateMBR(y2, y1, x2, x1);
					}

					//trata perimetro
					try
					{
						List<Point> Points = new List<Point>();
						if (WithHeadland)
						{
							// A single external boundary is used as is; several are loaded into a
							// DotSpatial polygon feature set, merged by UneLimites and turned back
							// into points.
							if (fieldBoundaryOut.Count == 1)
							{
								Points = fieldBoundaryOut[0].Points;
							}
							else if (fieldBoundaryOut.Count > 1)
							{
								IFeatureSet _Poly = new FeatureSet(FeatureType.Polygon);
								foreach (Boundary Pol in fieldBoundaryOut)
								{
									var Points1 = Teltano.WELBEBEX.PointExtension.ToCoordinate(Pol.Points);
									IBasicGeometry _cordEx = new Polygon(Points1);
									_Poly.AddFeature(_cordEx);
								}
								Points = Teltano.WELBEBEX.PointExtension.ToPoint(UneLimites(_Poly));
							}
							else
							{
								WithHeadland = false;
								novoBoundary = false;
								novoHeadland = false;
								WithHeadlandInternal = false;
							}
						}

						// Picks a CriaBoundary overload by what remains: both headland kinds, then
						// internal boundaries, then the outer perimeter only. A failure clears
						// flags so later steps skip those parts.
						if (WithHeadlandInternal & novoHeadland)
						{
							try
							{
								IFieldImportExportStream boundaryStream = fieldStream;
								boundaryStream.Boundary = CriaBoundary(exportContainer, SetupInterface.Setup.Fields[fieldIndex],
									novo, itemMbr, Points, fieldBoundaryOut2, HeadlandOut, HeadlandOut2, HeadlandArray2);
							}
							catch (Exception ex)
							{
								MessageBox.Show(I18n.TXT("@JD_EXP_Erro_CABECEIRAS") + ":\n\n" + linkTalhao + "\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
								WithHeadlandInternal = false;
								novoHeadland = false;
							}
						}
						else
						{
							if (novoBoundary & WithHeadland)
							{
								try
								{
									IFieldImportExportStream boundaryStream = fieldStream;
									boundaryStream.Boundary = CriaBoundary(exportContainer, SetupInterface.Setup.Fields[fieldIndex],
										novo, itemMbr, Points, fieldBoundaryOut2);
								}
								catch (Exception ex)
								{
									MessageBox.Show(I18n.TXT("@JD_EXP_Erro_LIMITES1")
										+ ":\n\n" + linkTalhao + "\n\n"
										+ ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
									WithHeadland = false;
									novoBoundary = false;
									novoHeadland = false;
									WithHeadlandInternal = false;
								}
							}
							else
							{
								if (WithHeadland)
								{
									try
									{
										IFieldImportExportStream boundaryStream = fieldStream;
										boundaryStream.Boundary = CriaBoundary(exportContainer, SetupInterface.Setup.Fields[fieldIndex],
											novo, itemMbr, Points);
									}
									catch (Exception ex)
									{
										MessageBox.Show(I18n.TXT("@JD_EXP_Erro_BEX3") + ":\n\n" + linkTalhao + "\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
										WithHeadland = false;
										novoBoundary = false;
										novoHeadland = false;
										WithHeadlandInternal = false;
									}
								}

								// Warns that internal boundaries exist while the boundary was not
								// built with them.
								if (novoBoundary)
								{
									MessageBox.Show(I18n.TXT("@JD_EXP_Erro_LIMITES2") + ".\n\n"
										+ I18n.TXT("@JD_EXP_CLIENTE") + ": " + cliente + "\n"
										+ I18n.TXT("@JD_EXP_FAZENDA") + ": " + fazenda + "\n"
										+ I18n.TXT("@JD_EXP_TALHAO") + ": " + talhao);
								}
							}

							// A successful call here or in the next block replaces the boundary
							// set above.
							if (WithHeadlandInternal)
							{
								try
								{
									IFieldImportExportStream boundaryStream = fieldStream;
									boundaryStream.Boundary = CriaBoundary(exportContainer, SetupInterface.Setup.Fields[fieldIndex],
										novo, itemMbr, Points, fieldBoundaryOut2, HeadlandOut2, WithHeadlandInternal, HeadlandArray2);
								}
								catch (Exception ex)
								{
									MessageBox.Show(I18n.TXT("@JD_EXP_Erro_HBI3") + ":\n\n" + linkTalhao + "\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
									WithHeadlandInternal = false;
								}
							}

							if (novoHeadland)
							{
								try
								{
									IFieldImportExportStream boundaryStream = fieldStream;
									boundaryStream.Boundary = CriaBoundary(exportContainer, SetupInterface.Setup.Fields[fieldIndex],
										novo, itemMbr, Points, fieldBoundaryOut2, HeadlandOut, WithHeadlandInternal, HeadlandArray2);
								}
								catch (Exception ex)
								{
									MessageBox.Show(I18n.TXT("@JD_EXP_Erro_HBE3") + ":\n\n" + linkTalhao + "\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
									WithHeadland = false;
								}
							}
						}
					}
					catch (Exception ex)
					{
						// Catches failures in merging or reading the perimeter; the field still
						// continues to export without a boundary.
						MessageBox.Show(I18n.TXT("@JD_EXP_Erro_LIMITES1") + ":\n\n" + linkTalhao + "\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					}

					// Define Headland, if exists
					if (novoHeadland || WithHeadlandInternal)
					{
						// Groups are attached only if a headland flag survived every step above.
						fieldStream.HeadlandGroups = HeadlandArray2;
					}

					// Define Flags, if exists
					List<IFlag> FlagList = new List<IFlag>();
					if (WithFlags)
					{
						try
						{
							// Flags are reduced to distinct names in order of first appearance, so
							// names A, B, A give the flags A and B.
							List<String> listaFlags = new List<string>();
							foreach (Flag flg in f.Flags)
							{
								if (worker.CancellationPending)
								{
									e.Cancel = true;
									return;
								}

								if (!listaFlags.Contains(flg.Name))
								{
									listaFlags.Add(flg.Name);
								}
							}
							foreach (string name in listaFlags)
							{
								if (worker.CancellationPending)
								{
									e.Cancel = true;
									return;
								}

								FlagList.Add(exportContainer.CreateFlag(name));
							}
						}
						catch
						{
							MessageBox.Show(I18n.TXT("@JD_EXP_Erro_FLG3"), I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							WithFlags = false;
						}
					}

					if (WithFlags)
					{
						try
						{
							// itemMbr -> MBR
							// FlagList -> Flag List
							// f -> field
							// exportContainer -> model interface in use
							IFieldFlagStream flagStream = CreateFlagExportStream(
								exportContainer, SetupInterface.Setup.Fields[fieldIndex],
								FlagList, itemMbr, f.Flags);
							((IExport)flagStream).Export();
							Console.WriteLine("Flag layer exported successfully.");

							RallaRia.VALVIDEX.Models.RCD.RcdCardModel cardModel = exportContainer.CreateCardModel();
							// Debug.Assert only runs in debug builds, so release builds do not
							// check that a flag stream exists.
							Debug.Assert(cardModel.GetStreams(RallaRia.VALVIDEX.Models.RCD.Enums.TargetStreamType.Flag).Count > 0);
						}
						catch (Exception ex)
						{
							MessageBox.Show(I18n.TXT("@JD_EXP_Erro_FLG3")
							+ ":\n\n" + linkTalhao + "\n\n"
							+ ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							WithFlags = false;
						}
					}

					try
					{
						// Finally exports the field
						exportar(exportContainer, SetupInterface, fieldStream, fieldStream2);
					}
					catch (Exception ex)
					{
						MessageBox.Show(I18n.TXT("@JD_EXP_Erro_STREAM2")
							+ ".\n\n" + linkTalhao + "\n\n"
							+ ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						continue;
					}

					pbrExport.Invoke(new Action(() =>
					{
						pbrExport.Increment(1);
						// For example, Maximum 4 and Value 1 gives 25; the "#" format prints it as
						// a whole number.
						double porcentagem = 100d / pbrExport.Maximum * pbrExport.Value;

						pbrExport.CreateGraphics().DrawString(porcentagem.ToString("#") + "%", new System.Drawing.Font("Arial", (float)10.25, FontStyle.Bold),
						System.Drawing.Brushes.Red, new PointF(pbrExport.Width / 2, pbrExport.Height / 2 - 8));
					}));
				}
				
				// Only reached after the loop; a cancel returns earlier and does not get here.
				liberaDrive();

				if (QtIntBoundErr > 0)
				{
					MessageBox.Show(I18n.TXT("@JD_EXP_Erro_LIMITES3") + ":" + QtIntBoundErr, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}

				// The success message is only shown for these two product switches; the
				// application exits either way.
				if (Program.produto == "/AGROCAD" | Program.produto == "/4AGRI")
				{
					MessageBox.Show(I18n.TXT("@JD_EXP_EXPORTACAO_OK"), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				}

				Application.Exit();

			}
			catch (Exception ex)
			{
				// Reached when reading the JSON or any step outside the per-field catches throws;
				// it releases the drive first, then reports and exits.
				liberaDrive();
				MessageBox.Show(I18n.TXT("@JD_EXP_Erro_EXPORT2") + ":\n\n" + ex.Message, I18n.TXT("@JD_EXP_Erro_EXPORT"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
				Application.Exit();
			}
		}
		#endregion
	}
}
