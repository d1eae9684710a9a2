/*
 * Colours LWPOLYLINE and POINT entities in the active drawing by a category read from their
 * extended data, and fills a legend list view with one row per category. Each button handler
 * selects every matching entity in the whole drawing and calls MAPA_TEMATICO with a mode string.
 * MAPA_TEMATICO groups entity ids by a label derived for that mode, can move each entity onto a
 * layer named after its label, and gives each group a palette colour or a colour taken from
 * lvGrupos. It then counts entities and vertices and passes one row per group to monta_lvlegenda.
 * All drawing changes run in one transaction that is committed only after the legend is rebuilt.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace MELROVAN
{
	public partial class CLASS : Form
	{
		/// <summary>
		/// The mode decides which xdata application and which '#'-separated field give the label. A
		/// mode not listed skips every entity, so no group is formed and the legend ends up empty.
		/// If the selection status is not OK, nothing changes apart from the screen refresh.
		/// </summary>
		public void MAPA_TEMATICO(PromptSelectionResult acSSPrompt, string TIPO)
		{
			bool createlayer = false;
			// CLEAR never asks about layers, so createlayer stays false in that mode. The question
			// is asked before the document is locked.
			if (TIPO != "CLEAR" && MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@CLASS_string34"), "Layers?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
			{
				createlayer = true;
			}
			// The document is locked because the drawing database is written from a form event,
			// not from a command.
			using (Application.DocumentManager.MdiActiveDocument.LockDocument())
			{
				Document acDoc = Application.DocumentManager.MdiActiveDocument;
				Editor acEd = acDoc.Editor;
				Database acCurDb = acDoc.Database;
				// Each inner list is one legend row: [0] colour as "r,g,b", [1] label, [2] entity
				// count, [3] vertex count, [4] estimated size text.
				List<List<string>> ITENSLEG = new List<List<string>>();
				if (acSSPrompt.Status == PromptStatus.OK)
				{
					SelectionSet acSSet = acSSPrompt.Value;
					Transaction trans = acCurDb.TransactionManager.StartTransaction();
					using (trans)
					{
						try
						{
							// nomes and ids are parallel: ids[i] holds every entity whose label is
							// nomes[i]. cores is filled only in GRUPO mode, and only when a new
							// group appears, so cores[i] also matches nomes[i].
							List<string> nomes = new List<string>();
							List<ObjectIdCollection> ids = new List<ObjectIdCollection>();
							List<Autodesk.AutoCAD.Colors.Color> cores = new List<Autodesk.AutoCAD.Colors.Color>();
							for (int i = 0; i < acSSet.Count; i++)
							{
								ObjectId id = acSSet.GetObjectIds()[i];
								// The entity is opened for write because its layer or colour may
								// be changed.
								Entity ent = trans.GetObject(id, OpenMode.ForWrite) as Entity;
								if (ent != null)
								{
									switch (TIPO)
									{
									case "CFT":
									{
										AddRegAppTableRecord("AGKEXPORT");
										ResultBuffer rbComida = ent.GetXDataForApplication("AGKEXPORT");
										if (rbComida != null)
										{
											string[] dados;
											foreach (TypedValue tv in rbComida)
											{
												// Every string value (group code 1000) in the xdata
												// is processed. If an entity carries several
												// strings, it is grouped once for each of them.
												if (tv.TypeCode == 1000)
												{
													// For example, "A#B#C#..." gives the label "A | B |
													// C" and the layer "A - B - C". A string with fewer
													// than three fields throws here, and the catch then
													// aborts the whole transaction.
													dados = (tv.Value.ToString()).Split('#');
													string label2 = dados[0] + " | " + dados[1] + " | " + dados[2];
													string layername = dados[0] + " - " + dados[1] + " - " + dados[2];
													if (createlayer)
													{
														PARALELISMO.Cria_Layer(layername, System.Drawing.Color.White);
														ent.Layer = layername;
													}
													// The order in which labels are first met fixes the
													// group index, and that index later picks the
													// palette colour.
													if (!nomes.Contains(label2))
													{
														nomes.Add(label2);
														ids.Add(new ObjectIdCollection { id });
													}
													else
													{
														ids[nomes.IndexOf(label2)].Add(id);
													}
												}
											}
											rbComida.Dispose();
										}
										break;
									}
									case "GLEBA":
									{
										AddRegAppTableRecord("AGKEXPORT");
										ResultBuffer rbComida = ent.GetXDataForApplication("AGKEXPORT");
										if (rbComida != null)
										{
											string[] dados;
											foreach (TypedValue tv in rbComida)
											{
												if (tv.TypeCode == 1000)
												{
													dados = (tv.Value.ToString()).Split('#');
													// The fourth field is used, so "a#b#c#7" gives the
													// label "7" and the layer "GLEBA 7".
													string label2 = dados[3];
													string layername = "GLEBA " + label2;
													if (createlayer)
													{
														PARALELISMO.Cria_Layer(layername, System.Drawing.Color.White);
														ent.Layer = layername;
													}
													if (!nomes.Contains(label2))
													{
														nomes.Add(label2);
														ids.Add(new ObjectIdCollection { id });
													}
													else
													{
														ids[nomes.IndexOf(label2)].Add(id);
													}
												}
											}
											rbComida.Dispose();
										}
										break;
									}
									case "NOME":
									{
										AddRegAppTableRecord("AGKDATA");
										ResultBuffer rbComida = ent.GetXDataForApplication("AGKDATA");
										if (rbComida != null)
										{
											string[] dados;
											foreach (TypedValue tv in rbComida)
											{
												if (tv.TypeCode == 1000)
												{
													dados = (tv.Value.ToString()).Split('#');
													// The last field is used; a string without '#' is
													// used whole.
													string label2 = dados.Last();
													string layername = label2;
													if (createlayer)
													{
														PARALELISMO.Cria_Layer(layername, System.Drawing.Color.White);
														ent.Layer = layername;
													}
													if (!nomes.Contains(label2))
													{
														nomes.Add(label2);
														ids.Add(new ObjectIdCollection { id });
													}
													else
													{
														ids[nomes.IndexOf(label2)].Add(id);
													}
												}
											}
											rbComida.Dispose();
										}
										break;
									}
									case "TIPO":
									{
										// tipocft defaults to "N" and takes the trimmed,
										// upper-cased second AGKDATA field from the last string
										// read. It only affects how "BIN" is translated below.
										string tipocft = "N";
										AddRegAppTableRecord("AGKDATA");
										ResultBuffer rbComida = ent.GetXDataForApplication("AGKDATA");
										if (rbComida != null)
										{
											foreach (TypedValue tv in rbComida)
											{
												if (tv.TypeCode == 1000)
												{
													string[] dados = (tv.Value.ToString()).Split('#');
													tipocft = dados[1].Trim().ToUpper();
												}
											}
											rbComida.Dispose();
										}
										AddRegAppTableRecord("AGKEXPORT");
										rbComida = ent.GetXDataForApplication("AGKEXPORT");
										if (rbComida != null)
										{
											string[] dados;
											foreach (TypedValue tv in rbComida)
											{
												if (tv.TypeCode == 1000)
												{
													dados = (tv.Value.ToString()).Split('#');
													string label2 = dados[4];
													// Known five-letter codes from the fifth AGKEXPORT
													// field are replaced by translated names. Any other
													// code is kept as it is and serves as both label and
													// layer name.
													switch (label2)
													{
													case "ADA":
														label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string51");
														break;
													case "FLG":
														label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string52");
														break;
													case "LAB":
														label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string53");
														break;
													case "CAB":
														label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string54");
														break;
													case "BEX":
														label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string55");
														break;
													case "BIN":
														if (tipocft == "S")
														{
															label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string56");
														}
														else
														{
															label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string57");
														}
														break;
													case "HBE":
														label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string58");
														break;
													case "HBI":
														label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string59");
														break;
													}
													string layername = label2;
													if (createlayer)
													{
														PARALELISMO.Cria_Layer(layername, System.Drawing.Color.White);
														ent.Layer = layername;
													}
													if (!nomes.Contains(label2))
													{
														nomes.Add(label2);
														ids.Add(new ObjectIdCollection { id });
													}
													else
													{
														ids[nomes.IndexOf(label2)].Add(id);
													}
												}
											}
											rbComida.Dispose();
										}
										break;
									}
									case "GRUPO":
									{
										AddRegAppTableRecord("AGKGROUP");
										ResultBuffer rbComida = ent.GetXDataForApplication("AGKGROUP");
										if (rbComida != null)
										{
											foreach (TypedValue tv in rbComida)
											{
												if (tv.TypeCode == 1000)
												{
													// The group text must parse as an integer that
													// indexes an existing lvGrupos row. Otherwise an
													// exception aborts the transaction. The background
													// colour of that row's first cell becomes the group
													// colour.
													string grupo = tv.Value.ToString().Trim().ToUpper();
													System.Drawing.Color corgrupo = lvGrupos.Items[Convert.ToInt32(grupo)].SubItems[0].BackColor;
													Autodesk.AutoCAD.Colors.Color cordowvalue = Autodesk.AutoCAD.Colors.Color.FromRgb(corgrupo.R, corgrupo.G, corgrupo.B);
													string label2 = AGK_Translation_Loader.I18n.TXT("@CLASS_string35") + grupo;
													string layername = label2;
													if (createlayer)
													{
														PARALELISMO.Cria_Layer(layername, System.Drawing.Color.White);
														ent.Layer = layername;
													}
													// Grouping and the legend use the bare number, while
													// the layer name adds the translated prefix.
													if (!nomes.Contains(grupo))
													{
														nomes.Add(grupo);
														ids.Add(new ObjectIdCollection { id });
														cores.Add(cordowvalue);
													}
													else
													{
														ids[nomes.IndexOf(grupo)].Add(id);
													}
												}
											}
											rbComida.Dispose();
										}
										break;
									}
									case "CLEAR":
										// Colour index 256 is ByLayer, so the entity shows its
										// layer colour again. The legend list is reset, so the
										// legend is cleared.
										ent.ColorIndex = 256;
										ITENSLEG = new List<List<string>>();
										break;
									default:
										// Inside the loop, continue simply moves on to the next
										// selected entity.
										continue;
									}
								}
							}
							if (TIPO != "CLEAR")
							{
								for (int i = 0; i < nomes.Count; i++)
								{
									int node = 0;
									int closed = 0;
									int nodec = 0;
									int closedc = 0;

									// The palette index wraps by remainder once the groups
									// outnumber the palette entries. With 10 entries, group 13
									// uses entry 3.
									int indexcor = i;
									if (indexcor > PALETA_CORES.Count() - 1)
									{
										Math.DivRem(indexcor, PALETA_CORES.Count(), out indexcor);
									}
									// The palette entry is a colour index that must fit in a byte.
									// LookUpRgb turns it into packed RGB, and only R, G and B are
									// kept.
									System.Drawing.Color corpaleta = System.Drawing.Color.FromArgb(EntityColor.LookUpRgb(Convert.ToByte(PALETA_CORES[indexcor])));
									Autodesk.AutoCAD.Colors.Color cor = Autodesk.AutoCAD.Colors.Color.FromRgb(corpaleta.R, corpaleta.G, corpaleta.B);
									if (TIPO == "GRUPO")
									{
										cor = cores[i];
									}
									List<string> itenslegenda = new List<string>();
									// The colour is stored as text and parsed back into a
									// System.Drawing colour by monta_lvlegenda.
									itenslegenda.Add(cor.Red.ToString("0") + "," + cor.Green.ToString("0") + "," + cor.Blue.ToString("0"));
									itenslegenda.Add(nomes[i]);
									foreach (ObjectId id2 in ids[i])
									{
										Entity ent2 = trans.GetObject(id2, OpenMode.ForWrite) as Entity;
										// The exact type name is compared, so only lightweight
										// polylines count here. Closed ones are tallied as
										// polygons and open ones as line strings, each with its
										// vertex count.
										if (ent2.GetType().ToString() == "Autodesk.AutoCAD.DatabaseServices.Polyline")
										{
											Polyline pl = (ent2 as Polyline);
											if (pl.Closed)
											{
												closedc += pl.NumberOfVertices;
												closed++;
											}
											else
											{
												nodec += pl.NumberOfVertices;
												node++;
											}
											pl.Color = cor;
										}
										else
										{
											(ent2 as Entity).Color = cor;
											node++;
											nodec++;
										}
									}
									// For example, two closed polylines with 4 vertices each plus
									// one point give 3 entities and 9 vertices.
									itenslegenda.Add((node + closed).ToString("0"));
									itenslegenda.Add((nodec + closedc).ToString("0"));
									// The estimate adds a line-string size for the open items to a
									// polygon size for the closed ones. It is formatted with two
									// decimals.
									double shpabertasize = Teltano.GeoAPI.Utils.ShapefileSize(node, nodec, Teltano.GeoAPI.GeometryType.LineString);
									double shpfechadasize = Teltano.GeoAPI.Utils.ShapefileSize(closed, closedc, Teltano.GeoAPI.GeometryType.Polygon);
									itenslegenda.Add((shpabertasize + shpfechadasize).ToString("0.00"));
									ITENSLEG.Add(itenslegenda);
								}
							}
							// The legend is built before the commit, so an exception while
							// building it also rolls back the drawing changes. In CLEAR mode the
							// list passed in is empty.
							monta_lvlegenda(ITENSLEG);
							trans.Commit();
						}
						catch
						{
							// Every exception is swallowed without a message, and all entity
							// changes made in the transaction are undone.
							trans.Abort();
						}
					}
				}
				// The screen is redrawn after the lock block's work so the new colours show.
				acEd.UpdateScreen();
			}
		}

		/// <summary>
		/// The filter matches LWPOLYLINE or POINT entities that carry AGKEXPORT xdata (group code
		/// 1001). SelectAll searches the whole drawing without prompting, and an empty result
		/// leaves everything unchanged.
		/// </summary>
		private void button7_Click(object sender, EventArgs e)
		{
			TITULOLEG = AGK_Translation_Loader.I18n.TXT("@CLASS_string36");
			Document acDoc = Application.DocumentManager.MdiActiveDocument;
			Editor acEd = acDoc.Editor;
			Database acCurDb = acDoc.Database;
			TypedValue[] acTypValAr = new TypedValue[5];
			acTypValAr.SetValue(new TypedValue(-4, "<OR"), 0);
			acTypValAr.SetValue(new TypedValue(0, "LWPOLYLINE"), 1);
			acTypValAr.SetValue(new TypedValue(0, "POINT"), 2);
			acTypValAr.SetValue(new TypedValue(-4, "OR>"), 3);
			acTypValAr.SetValue(new TypedValue(1001, "AGKEXPORT"), 4);
			SelectionFilter acSelFtr = new SelectionFilter(acTypValAr);
			PromptSelectionResult acSSPrompt = acEd.SelectAll(acSelFtr);
			if (acSSPrompt.Status == PromptStatus.OK)
			{
				atu_botoes("Gleba");
				MAPA_TEMATICO(acSSPrompt, "GLEBA");
			}
		}

		/// <summary>
		/// Same selection as the GLEBA handler, but the title, button state and mode string are for
		/// TIPO.
		/// </summary>
		private void button6_Click(object sender, EventArgs e)
		{
			TITULOLEG = AGK_Translation_Loader.I18n.TXT("@CLASS_string37");
			Document acDoc = Application.DocumentManager.MdiActiveDocument;
			Editor acEd = acDoc.Editor;
			Database acCurDb = acDoc.Database;
			TypedValue[] acTypValAr = new TypedValue[5];
			acTypValAr.SetValue(new TypedValue(-4, "<OR"), 0);
			acTypValAr.SetValue(new TypedValue(0, "LWPOLYLINE"), 1);
			acTypValAr.SetValue(new TypedValue(0, "POINT"), 2);
			acTypValAr.SetValue(new TypedValue(-4, "OR>"), 3);
			acTypValAr.SetValue(new TypedValue(1001, "AGKEXPORT"), 4);
			SelectionFilter acSelFtr = new SelectionFilter(acTypValAr);
			PromptSelectionResult acSSPrompt = acEd.SelectAll(acSelFtr);
			if (acSSPrompt.Status == PromptStatus.OK)
			{
				atu_botoes("Tipo");
				MAPA_TEMATICO(acSSPrompt, "TIPO");
			}
		}

		/// <summary>
		/// Same selection, grouped by the lvGrupos index stored in AGKGROUP xdata.
		/// </summary>
		private void button8_Click(object sender, EventArgs e)
		{
			TITULOLEG = AGK_Translation_Loader.I18n.TXT("@CLASS_string38");
			Document acDoc = Application.DocumentManager.MdiActiveDocument;
			Editor acEd = acDoc.Editor;
			Database acCurDb = acDoc.Database;
			TypedValue[] acTypValAr = new TypedValue[5];
			acTypValAr.SetValue(new TypedValue(-4, "<OR"), 0);
			acTypValAr.SetValue(new TypedValue(0, "LWPOLYLINE"), 1);
			acTypValAr.SetValue(new TypedValue(0, "POINT"), 2);
			acTypValAr.SetValue(new TypedValue(-4, "OR>"), 3);
			acTypValAr.SetValue(new TypedValue(1001, "AGKEXPORT"), 4);
			SelectionFilter acSelFtr = new SelectionFilter(acTypValAr);
			PromptSelectionResult acSSPrompt = acEd.SelectAll(acSelFtr);
			if (acSSPrompt.Status == PromptStatus.OK)
			{
				atu_botoes("Grupo");
				MAPA_TEMATICO(acSSPrompt, "GRUPO");
			}
		}

		/// <summary>
		/// Only polylines are matched, with no OR block, so points keep whatever colour an earlier
		/// map gave them. The legend title is not changed.
		/// </summary>
		private void button9_Click(object sender, EventArgs e)
		{
			Document acDoc = Application.DocumentManager.MdiActiveDocument;
			Editor acEd = acDoc.Editor;
			Database acCurDb = acDoc.Database;
			TypedValue[] acTypValAr = new TypedValue[2];
			acTypValAr.SetValue(new TypedValue(0, "LWPOLYLINE"), 0);
			acTypValAr.SetValue(new TypedValue(1001, "AGKEXPORT"), 1);
			SelectionFilter acSelFtr = new SelectionFilter(acTypValAr);
			PromptSelectionResult acSSPrompt = acEd.SelectAll(acSelFtr);
			if (acSSPrompt.Status == PromptStatus.OK)
			{
				atu_botoes("Clear");
				MAPA_TEMATICO(acSSPrompt, "CLEAR");
			}
		}

		/// <summary>
		/// Same selection, grouped by the last field of the AGKDATA xdata.
		/// </summary>
		private void button10_Click(object sender, EventArgs e)
		{
			TITULOLEG = AGK_Translation_Loader.I18n.TXT("@CLASS_string39");
			Document acDoc = Application.DocumentManager.MdiActiveDocument;
			Editor acEd = acDoc.Editor;
			Database acCurDb = acDoc.Database;
			TypedValue[] acTypValAr = new TypedValue[5];
			acTypValAr.SetValue(new TypedValue(-4, "<OR"), 0);
			acTypValAr.SetValue(new TypedValue(0, "LWPOLYLINE"), 1);
			acTypValAr.SetValue(new TypedValue(0, "POINT"), 2);
			acTypValAr.SetValue(new TypedValue(-4, "OR>"), 3);
			acTypValAr.SetValue(new TypedValue(1001, "AGKEXPORT"), 4);
			SelectionFilter acSelFtr = new SelectionFilter(acTypValAr);
			PromptSelectionResult acSSPrompt = acEd.SelectAll(acSelFtr);
			if (acSSPrompt.Status == PromptStatus.OK)
			{
				atu_botoes("Nome");
				MAPA_TEMATICO(acSSPrompt, "NOME");
			}
		}

		/// <summary>
		/// Rebuilds lvLeg from scratch. Clear removes the columns as well as the items, so the
		/// columns are added again on each call.
		/// </summary>
		public void monta_lvlegenda(List<List<string>> ITENSLEG)
		{
			lvLeg.Items.Clear();
			lvLeg.Clear();
			lvLeg.View = View.Details;
			lvLeg.Columns.Add(AGK_Translation_Loader.I18n.TXT("@CLASS_string40"));
			lvLeg.Columns.Add(AGK_Translation_Loader.I18n.TXT("@CLASS_string41"));
			lvLeg.Columns.Add(AGK_Translation_Loader.I18n.TXT("@CLASS_string42"));
			lvLeg.Columns.Add(AGK_Translation_Loader.I18n.TXT("@CLASS_string43"));
			lvLeg.Columns.Add(AGK_Translation_Loader.I18n.TXT("@CLASS_string44"));
			lvLeg.Columns[0].Width = 150;
			lvLeg.Columns[1].Width = 400;
			lvLeg.Columns[2].Width = 120;
			lvLeg.Columns[3].Width = 120;
			lvLeg.Columns[4].Width = 150;
			lvLeg.Columns[0].TextAlign = HorizontalAlignment.Center;
			lvLeg.Columns[1].TextAlign = HorizontalAlignment.Center;
			lvLeg.Columns[2].TextAlign = HorizontalAlignment.Center;
			lvLeg.Columns[3].TextAlign = HorizontalAlignment.Center;
			lvLeg.Columns[4].TextAlign = HorizontalAlignment.Center;
			// Rows are sorted by label text with the default string comparison, so "10" comes
			// before "2". Each colour stays on its own row because it travels with the row.
			ITENSLEG = ITENSLEG.OrderBy((List<string> list) => list[1]).ToList();
			for (int i = 0; i < ITENSLEG.Count; i++)
			{
				// Five empty cells are created so that sub-item indices 0 to 4 exist. The first
				// column shows only a colour swatch.
				ListViewItem item = new ListViewItem(new string[5] { "", "", "", "", "" });
				lvLeg.Items.Add(item);
				// Without this, the item's own style would override the back colour set on the
				// first cell.
				lvLeg.Items[i].UseItemStyleForSubItems = false;
				string[] rgb = ITENSLEG[i][0].Split(',');
				// The "r,g,b" text written by MAPA_TEMATICO is split and parsed back into an
				// opaque colour.
				System.Drawing.Color CorDown = System.Drawing.Color.FromArgb(Convert.ToInt32(rgb[0]), Convert.ToInt32(rgb[1]), Convert.ToInt32(rgb[2]));
				lvLeg.Items[i].SubItems[0].BackColor = CorDown;
				lvLeg.Items[i].SubItems[1].Text = ITENSLEG[i][1];
				lvLeg.Items[i].SubItems[2].Text = ITENSLEG[i][2];
				lvLeg.Items[i].SubItems[3].Text = ITENSLEG[i][3];
				lvLeg.Items[i].SubItems[4].Text = ITENSLEG[i][4];
			}
		}
	}
}
