/*
 * Works inside AutoCAD from a Windows Forms window. It builds a colour legend table from the rows
 * of the lvLeg list view, moves entities onto layers named from fields of their '#'-separated
 * AGKEXPORT xdata, tags entities with group numbers, and splits polylines into pieces with a
 * limited number of vertices. Every drawing change is made inside a transaction on the active
 * document. The legend path runs from btnLegenda_Click to Inserir_Legenda_Tema.
 * btnReconhecer_Click runs ikla before monta_lv_classificacao, so the list is rebuilt after the
 * AGKGROUP tags are written. The dvpdnt command splits polylines and passes through CriaPolyXData,
 * which creates each new piece.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.DatabaseServices.Filters;
using System.IO;

namespace MELROVAN
{
    public partial class CLASS : System.Windows.Forms.Form
    {
        /// <summary>
        /// Asks for an insertion point and places a legend table in model space. Each DADOS row
        /// must hold an "r,g,b" colour, a label and three numbers, the last of which may have
        /// decimals. The table has DADOS.Count + 3 rows: title, headers, one row per entry and a
        /// totals row. For example, 2 entries give 5 rows, with data in rows 2–3 and totals in row
        /// 4.
        /// </summary>
        public void Inserir_Legenda_Tema(List<List<string>> DADOS, string TITULOLEG) {

            // The document is locked because this runs from a modeless form event, outside any
            // command context.
            using (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument()) {
                Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Autodesk.AutoCAD.DatabaseServices.Database db = acDoc.Database;
                Editor ed = acDoc.Editor;
                // The form is hidden so the user can pick in the drawing view. It is shown again
                // at the end whether or not a point was picked.
                this.Hide();
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                //SELECIONA PONTO PARA COLOCAR O PLOT
                PromptPointResult pResult = ed.GetPoint(AGK_Translation_Loader.I18n.TXT("@CLASS_string45"));
                // If the pick is cancelled or fails, no table is built and nothing is written.
                if (pResult.Status == PromptStatus.OK) {
                    //CRIA TABELA
                    Autodesk.AutoCAD.DatabaseServices.Table acTab = new Autodesk.AutoCAD.DatabaseServices.Table();
                    acTab.TableStyle = db.Tablestyle;
                    // The five columns are colour swatch, label, and the three values copied from
                    // DADOS[i][2..4].
                    acTab.SetSize(DADOS.Count + 3, 5);
                    acTab.SetRowHeight(50);
                    acTab.SetColumnWidth(100);
                    acTab.Position = pResult.Value;
                    acTab.Cells[0, 0].TextHeight = 10;
                    acTab.Cells[0, 0].Alignment = CellAlignment.MiddleCenter;
                    acTab.Cells[0, 0].TextString = TITULOLEG;
                    acTab.SetRowHeight(30);
                    acTab.Rows[1].TextHeight = 10;
                    acTab.Cells[1, 0].TextString = AGK_Translation_Loader.I18n.TXT("@CLASS_string40");
                    acTab.Cells[1, 1].TextString = AGK_Translation_Loader.I18n.TXT("@CLASS_string41");
                    acTab.Cells[1, 2].TextString = AGK_Translation_Loader.I18n.TXT("@CLASS_string42");
                    acTab.Cells[1, 3].TextString = AGK_Translation_Loader.I18n.TXT("@CLASS_string43");
                    acTab.Cells[1, 4].TextString = AGK_Translation_Loader.I18n.TXT("@CLASS_string44");

                    // These running totals feed the last row. Columns 2 and 3 are parsed as
                    // integers and column 4 as a double, so text that does not parse throws.
                    int TOTVERT = 0, TOTQTD = 0;
                    double TOTTAM = 0;
                    for (int i = 0; i < DADOS.Count; i++) {
                        acTab.Rows[i+2].TextHeight = 10;
                        acTab.Rows[i + 2].Alignment = CellAlignment.MiddleCenter;
                        // The swatch colour arrives as text in the form "r,g,b". For example,
                        // "0,128,255" becomes bytes 0, 128, 255. The swatch cell gets only a
                        // background colour and no text.
                        string[] cores = DADOS[i][0].Split(',');
                        byte r = Convert.ToByte(cores[0]), g = Convert.ToByte(cores[1]), b = Convert.ToByte(cores[2]);
                        acTab.Cells[i + 2, 0].BackgroundColor = Autodesk.AutoCAD.Colors.Color.FromRgb(r, g, b);
                        acTab.Cells[i + 2, 1].TextString = DADOS[i][1];
                        acTab.Cells[i + 2, 2].TextString = DADOS[i][2];
                        acTab.Cells[i + 2, 3].TextString = DADOS[i][3];
                        acTab.Cells[i + 2, 4].TextString = DADOS[i][4];
                        // The totals are summed from the same text that was written into the
                        // cells, so the totals row always matches the visible values.
                        TOTVERT += Convert.ToInt32(DADOS[i][2]);
                        TOTQTD += Convert.ToInt32(DADOS[i][3]);
                        TOTTAM += Convert.ToDouble(DADOS[i][4]);
                    }
                    // Merges the first two cells of the totals row so the "TOTAIS" label spans the
                    // swatch and label columns.
                    CellRange range = CellRange.Create(acTab, DADOS.Count + 2, 0, DADOS.Count + 2, 1);
                    acTab.MergeCells(range);
                    acTab.Rows[DADOS.Count + 2].TextHeight = 10;
                    acTab.Rows[DADOS.Count + 2].Alignment = CellAlignment.MiddleCenter;
                    acTab.Cells[DADOS.Count + 2, 0].TextString = "TOTAIS ";
                    acTab.Cells[DADOS.Count + 2, 2].TextString = TOTVERT.ToString("0");
                    acTab.Cells[DADOS.Count + 2, 3].TextString = TOTQTD.ToString("0");
                    acTab.Cells[DADOS.Count + 2, 4].TextString = TOTTAM.ToString("0.00");

                    // The layout is generated before the table is added to the database, so the
                    // cell sizes reflect the text set above.
                    acTab.GenerateLayout();

                    Autodesk.AutoCAD.DatabaseServices.Transaction myT = acDoc.TransactionManager.StartTransaction();

                    using (myT) {
                        Autodesk.AutoCAD.DatabaseServices.BlockTable acBlkTbl;
                        acBlkTbl = myT.GetObject(acDoc.Database.BlockTableId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.BlockTable;

                        Autodesk.AutoCAD.DatabaseServices.BlockTableRecord acBlkTblRec;
                        acBlkTblRec = myT.GetObject(acBlkTbl[Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace],
                                                        OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.BlockTableRecord;
                        // The table is a new object, so it must be both appended to model space
                        // and registered with the transaction. Otherwise it is not saved on
                        // commit.
                        acBlkTblRec.AppendEntity(acTab);
                        myT.AddNewlyCreatedDBObject(acTab, true);
                        myT.Commit();

                    }

                }
                // Runs even after a cancelled pick, so the form always comes back.
                this.Show();

            }

        }

        

        

        /// <summary>
        /// Turns each lvLeg item into the five-string row format that Inserir_Legenda_Tema expects.
        /// Subitem 0's background colour becomes "R,G,B" text, which is parsed back into a colour
        /// when the table is built. An empty list only shows a warning and draws nothing. TITULOLEG
        /// is passed as the table title.
        /// </summary>
        private void btnLegenda_Click(object sender, EventArgs e) {

            List<List<string>> DADOS = new List<List<string>>();
            for (int i = 0; i < lvLeg.Items.Count; i++) {
                List<string> DADO = new List<string>();
                // Formatting with "0" gives plain decimal bytes such as "34,139,34", which matches
                // the comma split in Inserir_Legenda_Tema.
                DADO.Add(lvLeg.Items[i].SubItems[0].BackColor.R.ToString("0") + "," + lvLeg.Items[i].SubItems[0].BackColor.G.ToString("0") + "," + lvLeg.Items[i].SubItems[0].BackColor.B.ToString("0"));
                DADO.Add(lvLeg.Items[i].SubItems[1].Text.ToString());
                DADO.Add(lvLeg.Items[i].SubItems[2].Text.ToString());
                DADO.Add(lvLeg.Items[i].SubItems[3].Text.ToString());
                DADO.Add(lvLeg.Items[i].SubItems[4].Text.ToString());
                DADOS.Add(DADO);
            }
            if (DADOS.Count > 0) {
                Inserir_Legenda_Tema(DADOS, TITULOLEG);
            } else {
                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@CLASS_string46"), AGK_Translation_Loader.I18n.TXT("@CLASS_string47"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            
        }

        

        private void btnTLayers_Click(object sender, EventArgs e) {

        }

        private void rbLayCFT_CheckedChanged(object sender, EventArgs e) {

        }

        
        /// <summary>
        /// After a Yes/No confirmation, moves every entity that has AGKDATA xdata onto a layer. The
        /// layer is named from the field that TIPO picks out of the entity's AGKEXPORT string, or
        /// from the last part of its AGKDATA string. All changes are made in one transaction, so an
        /// AutoCAD exception discards every layer change.
        /// </summary>
        private void Trocar_Layer_Class(string TIPO) {

            if (MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@CLASS_string48"), AGK_Translation_Loader.I18n.TXT("@CLASS_string49"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes) {
                using (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument()) {
                    Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                    Autodesk.AutoCAD.EditorInput.Editor ed = acDoc.Editor;
                    Autodesk.AutoCAD.DatabaseServices.Database db = acDoc.Database;
                    //SELECIONA TODOS OS OBJETOS COM AGKDATA

                    TypedValue[] filterlist = new TypedValue[1];
                    // SelectAll with this filter takes every entity in the drawing that carries
                    // AGKDATA xdata, without asking the user to pick.
                    filterlist[0] = (new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"));
                    SelectionFilter filter = new SelectionFilter(filterlist);
                    PromptSelectionResult selRes = ed.SelectAll(filter);

                    if (selRes.Status == PromptStatus.OK) {

                        SelectionSet selSet = selRes.Value;
                        Autodesk.AutoCAD.DatabaseServices.Transaction ts = db.TransactionManager.StartTransaction();


                        using (ts) {
                            try {
                                for (int i = 0; i < selSet.Count; i++) {
                                    Autodesk.AutoCAD.DatabaseServices.ObjectId id =
                                            selSet.GetObjectIds()[i];

                                    Entity teste =
                                            ts.GetObject(id, OpenMode.ForWrite)
                                            as Entity;

                                    if (teste != null) {
                                        AddRegAppTableRecord("AGKDATA");
                                        ResultBuffer rb = teste.GetXDataForApplication("AGKDATA");

                                        string NOME = "OBJETO";

                                        // If AGKDATA holds several ASCII strings, the last one
                                        // wins. NOME keeps only the text after the final '#', in
                                        // upper case. For example, "lote#area#poço" gives "POÇO".
                                        // If no string is found, NOME stays "OBJETO".
                                        foreach (TypedValue tv in rb) {
                                            if (tv.TypeCode == (int)DxfCode.ExtendedDataAsciiString) {
                                                NOME = tv.Value.ToString().ToUpper().Split('#').Last();
                                            }
                                        }
                                        rb.Dispose();

                                        AddRegAppTableRecord("AGKEXPORT");
                                        rb = teste.GetXDataForApplication("AGKEXPORT");
                                        // Entities without AGKEXPORT xdata are skipped and keep
                                        // their current layer.
                                        if (rb == null) { continue; }
                                        foreach (TypedValue tv in rb) {
                                            if (tv.TypeCode == (int)DxfCode.ExtendedDataAsciiString) {
                                                // The AGKEXPORT string must have at least five
                                                // '#'-separated fields. For example, "c1#f2#t3#g4#x"
                                                // gives CFT "C1 - F2 - T3", CLIENTE "C1", GLEBA "G4"
                                                // and TIPO "X".
                                                string[] valores = tv.Value.ToString().ToUpper().Split('#');
                                                string LAYER = valores[0] + " - " + valores[1] + " - " + valores[2];
                                                string LCLIENTE = valores[0];
                                                string LFAZENDA = valores[1];
                                                string LTALHAO = valores[2];
                                                string LGLEBA = valores[3];
                                                string LTIPO = valores[4];
                                                string vLAYER = "";

                                                // Any TIPO not listed here leaves vLAYER empty, so
                                                // the entry is skipped below.
                                                switch (TIPO) {
                                                    case "CFT":
                                                        vLAYER = LAYER;  break;
                                                    case "CLIENTE":
                                                        vLAYER = LCLIENTE; break;
                                                    case "FAZENDA":
                                                        vLAYER = LFAZENDA; break;
                                                    case "TALHAO":
                                                        vLAYER = LTALHAO; break;
                                                    case "GLEBA":
                                                        vLAYER = LGLEBA; break;
                                                    case "TIPO":
                                                        vLAYER = LTIPO; break;
                                                    case "NOME":
                                                        vLAYER = NOME; break;

                                                }
                                                // This continue only skips the current xdata string.
                                                // Any later ASCII string in the same AGKEXPORT
                                                // buffer is still processed and can change the layer
                                                // again.
                                                if (vLAYER == "") { continue; }
                                                // Cria_Layer is called before the assignment because
                                                // an entity's Layer must name a layer that already
                                                // exists in the drawing.
                                                PARALELISMO.Cria_Layer(vLAYER, System.Drawing.Color.LightGray);
                                                teste.Layer = vLAYER;
                                            }
                                        }
                                        rb.Dispose();
                                    }
                                }
                                // The completion message appears before Commit. Closing it is what
                                // lets the changes be saved.
                                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@CLASS_string50"));

                                ts.Commit();
                            } catch (Autodesk.AutoCAD.Runtime.Exception ex) {
                                MessageBox.Show(ex.Message.ToString());
                                ts.Abort();
                            }
                        }
                    }
                }
            }
        }

        private void button5_Click_1(object sender, EventArgs e) {
            Trocar_Layer_Class("CFT");
        }

        private void button6_Click_1(object sender, EventArgs e) {
            Trocar_Layer_Class("CLIENTE");
        }

        private void button7_Click_1(object sender, EventArgs e) {
            Trocar_Layer_Class("FAZENDA");
        }

        private void button8_Click_1(object sender, EventArgs e) {
            Trocar_Layer_Class("TALHAO");
        }

        private void button9_Click_1(object sender, EventArgs e) {
            Trocar_Layer_Class("GLEBA");
        }

        private void button10_Click_1(object sender, EventArgs e) {
            Trocar_Layer_Class("TIPO");
        }

        private void button11_Click(object sender, EventArgs e) {
            Trocar_Layer_Class("NOME");
        }

        private void button12_Click(object sender, EventArgs e) {
            Trocar_Layer_Class("GRUPO");
        }

        /// <summary>
        /// Gives each AGKEXPORT-tagged lightweight polyline or point an AGKGROUP number. Entities
        /// whose AGKEXPORT string matches once its last four characters are removed get the same
        /// number. Numbers start at 0 on every run and follow the order of the selection. Any
        /// exception aborts the whole transaction, so no tags are written.
        /// </summary>
        public static void ikla() {
            using (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument()) {
                Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Autodesk.AutoCAD.EditorInput.Editor acDocEd = acDoc.Editor;
                Autodesk.AutoCAD.DatabaseServices.Database acCurDb = acDoc.Database;

                // The <OR … OR> pair accepts either entity type. The xdata entry outside the pair
                // must also match, so only LWPOLYLINE or POINT entities that carry AGKEXPORT are
                // selected.
                TypedValue[] filterlist = new TypedValue[5];
                filterlist[0] = (new TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "<OR"));
                filterlist[1] = (new TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Start, "LWPOLYLINE"));
                filterlist[2] = (new TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Start, "POINT"));
                filterlist[3] = (new TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "OR>"));
                filterlist[4] = (new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"));

                PromptSelectionResult PSR;
                SelectionFilter filter = new SelectionFilter(filterlist);
                PSR = acDocEd.SelectAll(filter);

                if (PSR.Status == PromptStatus.OK) {
                    SelectionSet selSet = PSR.Value;
                    Autodesk.AutoCAD.DatabaseServices.Transaction myT = acCurDb.TransactionManager.StartTransaction();
                    using (myT) {
                        try {
                            List<string> GRUPOS = new List<string>();
                            for (int i = 0; i < selSet.Count; i++) {
                                ObjectId acPolyObjId = selSet.GetObjectIds()[i];
                                Autodesk.AutoCAD.DatabaseServices.DBObject acDbObj = myT.GetObject(acPolyObjId, OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.DBObject;
                                // Polylines with a constant width above 5 are left out of
                                // grouping. Points and all other polylines pass.
                                bool ISPLN = true;
                                if(acDbObj.GetType().ToString()== "Autodesk.AutoCAD.DatabaseServices.Polyline") {
                                    if((acDbObj as Autodesk.AutoCAD.DatabaseServices.Polyline).ConstantWidth > 5) { ISPLN = false; }
                                }
                                Entity acPoly = acDbObj as Entity;
                                if ((acPoly != null)&& ISPLN) {
                                    string idPER = "";
                                    //BUSCA INFORMAÇÕES LAYER
                                    AddRegAppTableRecord("AGKEXPORT");
                                    // Only the last ASCII string of the AGKEXPORT xdata is kept as
                                    // the group key. An entity with no such string is not tagged.
                                    ResultBuffer rb = acPoly.GetXDataForApplication("AGKEXPORT");
                                    if (rb != null) {
                                        foreach (TypedValue tv in rb) {
                                            if (tv.TypeCode == (int)DxfCode.ExtendedDataAsciiString) { idPER = tv.Value.ToString(); }
                                        }
                                        rb.Dispose();
                                    }
                                    //SALVA IDLAYER_GROUP
                                    if (idPER.Length > 0) {
                                        int idGRUP = 0;
                                        // Drops the last four characters before comparing. For
                                        // example, "ABC0001" and "ABC0002" both become "ABC" and
                                        // share one group. A string shorter than four characters
                                        // makes Substring throw, which aborts the run.
                                        idPER = idPER.Substring(0, idPER.Length - 4);
                                        // GRUPOS keeps keys in first-seen order, so a key's index
                                        // is its group number. For example, keys "A", "B", "A"
                                        // give 0, 1, 0.
                                        if (!GRUPOS.Contains(idPER)) {
                                            GRUPOS.Add(idPER);
                                            idGRUP = GRUPOS.Count - 1;
                                        } else { idGRUP = GRUPOS.IndexOf(idPER); }
                                        AddRegAppTableRecord("AGKGROUP");
                                        rb = new ResultBuffer(
                                                new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKGROUP"),
                                                new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)DxfCode.ExtendedDataAsciiString, idGRUP.ToString()));
                                        // Setting XData with an AGKGROUP buffer replaces only that
                                        // application's xdata. The entity's AGKEXPORT and AGKDATA
                                        // entries are kept.
                                        acPoly.XData = rb;
                                        rb.Dispose();
                                    }
                                }
                            }
                            // Giving focus back to the drawing and refreshing the screen happens
                            // only after a successful commit.
                            myT.Commit();
                            Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                            acDocEd.UpdateScreen();
                        } catch { myT.Abort(); }
                    }
                }
            }
        }

        /// <summary>
        /// Splits each selected lightweight polyline into open pieces of at most NRVERT vertices.
        /// Consecutive pieces share an endpoint. Each piece copies the source's layer and its
        /// AGKEXPORT and AGKDATA strings, and the source is erased. This runs as a command, so no
        /// explicit document lock is taken.
        /// </summary>
        [CommandMethod("dvpdnt")]
        public static void dividir_nro_vertices() {
            Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Autodesk.AutoCAD.EditorInput.Editor acDocEd = acDoc.Editor;
            Autodesk.AutoCAD.DatabaseServices.Database acCurDb = acDoc.Database;

            TypedValue[] filterlist = new TypedValue[1];
            filterlist[0] = (new TypedValue(0, "LWPOLYLINE"));
            SelectionFilter filter = new SelectionFilter(filterlist);
            PromptSelectionResult PSR = acDocEd.GetSelection(filter);

            if (PSR.Status == PromptStatus.OK) {
                // The vertex limit comes from the LISP variable NRVERT, which must hold an integer
                // when the command runs.
                int MAXPT = Convert.ToInt32(acDoc.GetLispSymbol("NRVERT").ToString());
                SelectionSet selSet = PSR.Value;
                Autodesk.AutoCAD.DatabaseServices.Transaction myT = acCurDb.TransactionManager.StartTransaction();
                using (myT) {
                    try {
                        for (int i = 0; i < selSet.Count; i++) {
                            ObjectId acPolyObjId = selSet.GetObjectIds()[i];
                            Polyline acPoly = myT.GetObject(acPolyObjId, OpenMode.ForWrite) as Polyline;
                            List<Point2d> LISTPTSE = new List<Point2d>();
                            if (acPoly != null) {
                                //BUSCAR LAYER ANTIGO
                                string LAY = acPoly.Layer;
                                //LISTA TODOS OS VERTICES
                                for (int j = 0; j < acPoly.NumberOfVertices; j++) { LISTPTSE.Add(new Point2d(acPoly.GetPoint2dAt(j).X, acPoly.GetPoint2dAt(j).Y)); }
                                // LISTPTSE holds the points to divide, repeating the first at the end when closed.
                                if (acPoly.Closed) { LISTPTSE.Add(LISTPTSE[0]); }

                                //BUSCA INFORMAÇÕES EXPORTAÇÃO
                                string AGKEXPORT = "";
                                AddRegAppTableRecord("AGKEXPORT");
                                ResultBuffer rb = acPoly.GetXDataForApplication("AGKEXPORT");
                                if (rb != null) {
                                    foreach (TypedValue tv in rb) {
                                        if (tv.TypeCode == (int)DxfCode.ExtendedDataAsciiString) { AGKEXPORT = tv.Value.ToString(); }
                                    }
                                    rb.Dispose();
                                }
                                //BUSCA INFORMAÇÕES DADOS
                                string AGKDATA = "";
                                AddRegAppTableRecord("AGKDATA");
                                rb = acPoly.GetXDataForApplication("AGKDATA");
                                if (rb != null) {
                                    foreach (TypedValue tv in rb) {
                                        if (tv.TypeCode == (int)DxfCode.ExtendedDataAsciiString) { AGKDATA = tv.Value.ToString(); }
                                    }
                                    rb.Dispose();
                                }

                                // Chunking trace with MAXPT = 3 and points P0..P4: the first three
                                // fill a piece. At j = 3 that piece is stored and a new one starts
                                // with P2, so the result is [P0,P1,P2] and [P2,P3,P4]. Closed
                                // polylines end with P0 repeated, so the last piece closes the
                                // loop.
                                List<List<Point2d>> LISTPTS = new List<List<Point2d>>();
                                List<Point2d> POINTS = new List<Point2d>();
                                int MPT = 0;
                                for (int j = 0; j < LISTPTSE.Count; j++) {
                                    // MPT counts the points in the current piece. It is reset to
                                    // 1, not 0, because the shared endpoint carried over counts
                                    // toward the next piece's limit.
                                    if (MPT == MAXPT) {
                                        MPT = 1;
                                        LISTPTS.Add(POINTS);
                                        POINTS = new List<Point2d> { POINTS.Last() };
                                    }
                                    POINTS.Add(LISTPTSE[j]);
                                    MPT += 1;
                                }

                                // Stores the last partial piece. A piece with one point happens
                                // only when the source yields a single point. That point is
                                // doubled because CriaPolyXData needs more than one point to
                                // create anything.
                                if (POINTS.Count > 0) {
                                    if (POINTS.Count == 1) {
                                        POINTS.Add(LISTPTSE.Last());
                                    }
                                    LISTPTS.Add(POINTS);
                                }


                                foreach (var PTS in LISTPTS) {
                                    // The piece is created in a nested transaction and then
                                    // reopened through myT to attach the xdata. A piece of fewer
                                    // than two points returns ObjectId.Null and is skipped.
                                    ObjectId nPLY = CriaPolyXData(PTS, LAY);
                                    if (nPLY != ObjectId.Null) {
                                        Polyline pline = myT.GetObject(nPLY, OpenMode.ForWrite) as Polyline;
                                        if (pline != null) {
                                            if (AGKEXPORT != "") {
                                                AddRegAppTableRecord("AGKEXPORT");

                                                rb = new ResultBuffer(
                                                    new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"),
                                                    new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)DxfCode.ExtendedDataAsciiString, AGKEXPORT));
                                                // Only strings that were actually found are copied.
                                                // Empty ones add no xdata for that application.
                                                pline.XData = rb;
                                                rb.Dispose();
                                            }
                                            if (AGKDATA != "") {
                                                AddRegAppTableRecord("AGKDATA");

                                                rb = new ResultBuffer(
                                                    new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                                    new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)DxfCode.ExtendedDataAsciiString, AGKDATA));
                                                // Assigning the AGKDATA buffer replaces only
                                                // AGKDATA's entry, so the AGKEXPORT entry set just
                                                // above stays on the piece.
                                                pline.XData = rb;
                                                rb.Dispose();
                                            }
                                        }
                                    }

                                }
                                // The source polyline is erased once its pieces are made, even if
                                // no piece was created.
                                acPoly.Erase();


                            }
                        }
                        // One commit covers every selected polyline. An exception anywhere aborts
                        // all pieces and erasures together.
                        myT.Commit();

                    } catch { myT.Abort(); }
                }
            }

        }

        //L LST PONTOS
        public static ObjectId CriaPolyXData(List<Point2d> Lpts, string LAYER) {
            // Adds an open lightweight polyline with the given points, in order, on layer LAYER to
            // model space, and returns its ObjectId. The layer name must already exist. Fewer than
            // two points, or any exception, returns ObjectId.Null.
            Autodesk.AutoCAD.DatabaseServices.Database acCurDb = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            try {
                if (Lpts.Count > 1) {

                    // When called inside dividir_nro_vertices, this transaction is nested. Its
                    // commit is kept only if the outer transaction also commits.
                    using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acCurDb.TransactionManager.StartTransaction()) {
                        Autodesk.AutoCAD.DatabaseServices.BlockTable acBlkTbl;
                        acBlkTbl = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.BlockTable;

                        Autodesk.AutoCAD.DatabaseServices.BlockTableRecord acBlkTblRec;
                        acBlkTblRec = acTrans.GetObject(acBlkTbl[Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace],
                                                        OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.BlockTableRecord;
                        using (Autodesk.AutoCAD.DatabaseServices.Polyline acPolyLine = new Autodesk.AutoCAD.DatabaseServices.Polyline()) {
                            for (int i = 0; i < Lpts.Count; i++) {
                                // All bulges and widths are 0, so every segment is a straight line
                                // with no width.
                                acPolyLine.AddVertexAt(i, Lpts[i], 0, 0, 0);
                            }
                            acPolyLine.Layer = LAYER;
                            acBlkTblRec.AppendEntity(acPolyLine);
                            acTrans.AddNewlyCreatedDBObject(acPolyLine, true);
                            acTrans.Commit();
                            return acPolyLine.ObjectId;
                        }
                    }
                }
                return ObjectId.Null;
            } catch { return ObjectId.Null; }
        }

        private void cbTAL_SelectedIndexChanged(object sender, EventArgs e) {

        }

        private void cbFAZ_SelectedValueChanged(object sender, EventArgs e) {

        }

        private void cbCLI_SelectedValueChanged(object sender, EventArgs e) {

        }

        private void cbTAL_SelectedValueChanged(object sender, EventArgs e) {

        }

        private void cbCLI_TextChanged(object sender, EventArgs e) {

        }

        /// <summary>
        /// Leaving the client, farm and plot combo boxes each runs its matching add_ routine. This
        /// happens on focus loss, not on every edit.
        /// </summary>
        private void cbCLI_Leave(object sender, EventArgs e) {
            add_CLI();
        }

        private void cbCLI_TextUpdate(object sender, EventArgs e) {

        }

        private void cbCLI_Validated(object sender, EventArgs e) {

        }

        private void cbFAZ_Leave(object sender, EventArgs e) {
            add_FAZ();
        }

        private void cbTAL_Leave(object sender, EventArgs e) {
            add_TAL();
        }

        private void cbTipo_SelectedIndexChanged(object sender, EventArgs e) {

        }


        private void tabPage1_Click(object sender, EventArgs e) {

        }

        /// <summary>
        /// The form is disabled with a wait cursor while ikla tags groups. The classification list
        /// is then rebuilt from the new tags before the form is re-enabled.
        /// </summary>
        private void btnReconhecer_Click(object sender, EventArgs e) {
            this.Cursor = Cursors.WaitCursor;
            this.Enabled = false;
            ikla();

            monta_lv_classificacao();

            this.Enabled = true;
            this.Cursor = Cursors.Default;
        }

        private void chkLimQtd_CheckedChanged(object sender, EventArgs e) {
            // The checkbox state is stored as "1" or "0" under key KLA_04 through AGE_SETKEY. The
            // matching numeric field is enabled only while the box is checked.
            if (chkLimQtd.Checked) { AGE.AGENGINE.AGE_SETKEY("KLA_04", "1"); nrLimQtd.Enabled = true; } else {
                AGE.AGENGINE.AGE_SETKEY("KLA_04", "0"); nrLimQtd.Enabled = false;
            }
            // btnClaDiv stays enabled while at least one of the three limit boxes is checked. The
            // chkLimTam handler below repeats this rule.
            if (chkLimQtd.Checked || chkLimTam.Checked || chkLimVer.Checked) { btnClaDiv.Enabled = true; } else { btnClaDiv.Enabled = false; }
        }

        private void chkLimTam_CheckedChanged(object sender, EventArgs e) {
            if (chkLimTam.Checked) { AGE.AGENGINE.AGE_SETKEY("KLA_05", "1"); nrLimTam.Enabled = true; } else { AGE.AGENGINE.AGE_SETKEY("KLA_05", "0"); nrLimTam.Enabled = false; }
            if (chkLimQtd.Checked || chkLimTam.Checked || chkLimVer.Checked) { btnClaDiv.Enabled = true; } else { btnClaDiv.Enabled = false; }
        }
    }
}
