/*
 * Lets the user classify drawing polylines and points by writing attached extended data (xdata)
 * for the applications AGKGROUP, AGKEXPORT and AGKDATA. The main path starts from rows selected in
 * the lvGrupos list: each polyline whose AGKGROUP value names a selected row gets '#'-separated
 * export and data strings built from the four combo boxes. Other handlers filter entities with DXF
 * codes for entity type, open/closed flags and vertex count, and pass them to classify_type with
 * fixed data strings. One handler lets the user pick entities and replace the last field of their
 * AGKDATA string. The rest delegate to helpers for layer classification, removal, deletion and
 * thematic maps.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using App = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace MELROVAN
{
    public partial class CLASS : Form
    {
        /// <summary>
        /// Runs only with at least one row selected in lvGrupos. It copies the filled combo values
        /// into those rows and collects their row indices. It then finds every polyline whose
        /// AGKGROUP xdata holds one of those indices and rewrites its AGKEXPORT and AGKDATA xdata
        /// in one transaction.
        /// </summary>
        private void button1_Click_1(object sender, EventArgs e)
        {
            // With nothing selected, no drawing access happens and only the warning in the else
            // branch is shown.
            if (lvGrupos.SelectedItems.Count>0)
            {
                //Cria uma nova lista com os indices a serem classificados
                var idxs = new System.Collections.Generic.List<int>();
                // A blank combo box leaves the matching column unchanged, so the user can update,
                // for example, only the field column (sub-item 8) and keep columns 6, 7 and 9.
                for (int i = 0; i < lvGrupos.SelectedItems.Count; i++)
                {
                    if (cbCLI.Text.Trim()!="")
                    {
                        lvGrupos.SelectedItems[i].SubItems[6].Text = cbCLI.Text;
                    }
                    if (cbFAZ.Text.Trim()!="")
                    {
                        lvGrupos.SelectedItems[i].SubItems[7].Text = cbFAZ.Text;
                    }
                    if (cbTAL.Text.Trim()!="")
                    {
                        lvGrupos.SelectedItems[i].SubItems[8].Text = cbTAL.Text;
                    }
                    if (cbGLE.Text.Trim() != "")
                    {
                        lvGrupos.SelectedItems[i].SubItems[9].Text = cbGLE.Text;
                    }
                    // The stored value is the row's position in lvGrupos, which is later compared
                    // with the integer held in each polyline's AGKGROUP string.
                    idxs.Add(lvGrupos.SelectedItems[i].Index);
                }
                      
                // The lock is taken because this handler runs from the form rather than inside a
                // command, and entities are opened for write below; the lock is released when the
                // using block ends.
                using(App.DocumentManager.MdiActiveDocument.LockDocument())
                {
                    Document doc = App.DocumentManager.MdiActiveDocument;
                    Editor ed = doc.Editor;
                    Database db = doc.Database;
                    //seleciona as polilinhas do desenho do grupo desejado
                    TypedValue[] tv = new TypedValue[2];
                    
                    // The filter keeps only lightweight polylines (DXF start "LWPOLYLINE") that
                    // carry xdata registered under AGKGROUP, so untouched polylines never enter
                    // the loop.
                    tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 0);
                    tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKGROUP"), 1);
                    PromptSelectionResult psr;
                    var sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                    // SelectAll scans the whole drawing without prompting; if nothing matches, the
                    // status is not OK and no xdata is touched, although the list rows above have
                    // already been edited.
                    psr = ed.SelectAll(sf);

                    if (psr.Status == PromptStatus.OK)
                    {
                        SelectionSet ss = psr.Value;

                        using (Transaction tr = db.TransactionManager.StartTransaction())
                        {

                            try
                            {
                                // Both shared lists are replaced with empty ones before the loop,
                                // so any indices or groups gathered earlier are discarded each
                                // time this runs with a non-empty selection.
                                LIDX = new System.Collections.Generic.List<int>();
                                LGRUPOS = new System.Collections.Generic.List<CLASS.GRUPOS_CLA>();

                                for (int i = 0; i < ss.Count; i++)
                                {
                                    ObjectId id = ss.GetObjectIds()[i];
                                    // Entities are opened for write because every matched polyline
                                    // gets new xdata; the as-cast gives null for anything that is
                                    // not a Polyline, and such entities are skipped.
                                    Polyline p = tr.GetObject(id, OpenMode.ForWrite) as Polyline;                                   
                                    if (p != null)
                                    {                                        
                                        int idx = -1;
                                        AddRegAppTableRecord("AGKGROUP");
                                        ResultBuffer rbg = p.GetXDataForApplication("AGKGROUP");
                                        if (rbg != null)
                                        {
                                            var rbe = rbg.GetEnumerator();
                                            while (rbe.MoveNext())
                                            {
                                                TypedValue tvg = rbe.Current;
                                                // Convert.ToInt32 throws on a string that is not an
                                                // integer; the catch below then aborts the
                                                // transaction, so no polyline keeps any change. If
                                                // several strings match selected rows, the last one
                                                // wins.
                                                if (tvg.TypeCode == (int)DxfCode.ExtendedDataAsciiString && idxs.Contains(Convert.ToInt32(tvg.Value)))
                                                {
                                                    idx = Convert.ToInt32(tvg.Value);
                                                }
                                            }
                                            rbg.Dispose();
                                        }
                                        // idx stays -1 when the polyline's group row is not among
                                        // the selected rows, and that polyline is left unchanged.
                                        if (idx > -1) //se encontrar o indice do grupo
                                        {
                                            // Non-blank combo values take priority; blank ones are
                                            // filled from the existing AGKEXPORT string below,
                                            // field by field.
                                            var client = cbCLI.Text.Trim();
                                            var farm = cbFAZ.Text.Trim();
                                            var talh = cbTAL.Text.Trim();
                                            var gleb = cbGLE.Text.Trim();
                                            var tipo = "";

                                            // A polyline without AGKEXPORT xdata gets an empty
                                            // buffer, so the loop does nothing and tipo stays
                                            // empty, which later triggers the default type.
                                            rbg = p.GetXDataForApplication("AGKEXPORT") ?? new ResultBuffer();
                                            var rbx = rbg.GetEnumerator();
                                            while (rbx.MoveNext())
                                            {
                                                TypedValue tvg = rbx.Current;
                                                if (tvg.TypeCode == (int)DxfCode.ExtendedDataAsciiString)
                                                {
                                                    // Example: existing "a#b#c#d#ADA" with only cbCLI =
                                                    // "X" filled becomes fields A, B, C, D, ADA, giving
                                                    // client X and farm B, field C, plot D, type ADA.
                                                    // Combo text is not uppercased, only the stored data
                                                    // is.
                                                    var dado = tvg.Value.ToString().ToUpper().Split('#');
                                                    if (client.Trim() == "")
                                                    {
                                                        client = dado[0];
                                                    }
                                                    if (farm.Trim() == "")
                                                    {
                                                        farm = dado[1];
                                                    }
                                                    if (talh.Trim() == "")
                                                    {
                                                        talh = dado[2];
                                                    }
                                                    if (gleb.Trim() == "")
                                                    {
                                                        gleb = dado[3];
                                                    }
                                                    // The type is always taken from field 4 and never
                                                    // from the combos; a stored string with fewer than
                                                    // five fields throws IndexOutOfRangeException and
                                                    // aborts the whole transaction.
                                                    tipo = dado[4];                                                    
                                                }
                                            }
                                            rbg.Dispose();
                                            
                                            //atualiza os dados para exportação
                                            if (p.Closed) // se for uma polilinha fechada
                                            {
                                                // Closed polylines with no stored type default to
                                                // BEX.
                                                if (tipo.Trim() == "")
                                                {
                                                    tipo = "BEX";
                                                }
                                                AddRegAppTableRecord("AGKEXPORT");
                                                ResultBuffer rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, client + "#" + farm + "#" + talh + "#" + gleb + "#" + tipo));
                                                // Assigning XData with a buffer headed by AGKEXPORT
                                                // replaces only that application's xdata, so the
                                                // AGKGROUP entry read above stays on the entity.
                                                p.XData = rb;
                                                rb.Dispose();
                                                AddRegAppTableRecord("AGKDATA");
                                                // Closed polylines always get this fixed four-field
                                                // AGKDATA string, overwriting any earlier AGKDATA
                                                // value.
                                                ResultBuffer ra = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, "0#0#0#LIMITE EXTERNO"));
                                                p.XData = ra;
                                                ra.Dispose();
                                                
                                            }
                                            else //se for uma linha aberta
                                            {
                                                // Open polylines with no stored type default to ADA.
                                                if (tipo.Trim() == "")
                                                {
                                                    tipo = "ADA";
                                                }
                                                
                                                AddRegAppTableRecord("AGKEXPORT");
                                                ResultBuffer rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, client + "#" + farm + "#" + talh + "#" + gleb + "#" + tipo));
                                                p.XData = rb;
                                                rb.Dispose();
                                                AddRegAppTableRecord("AGKDATA");
                                                // Open polylines get a three-field AGKDATA string,
                                                // one field shorter than the closed case.
                                                ResultBuffer ra = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, "0#0#CURVA"));
                                                p.XData = ra;
                                                ra.Dispose();
                                                
                                            }
                                        }
                                    }                                    
                                }

                                
                                // Commit happens only after every selected polyline has been
                                // processed, so any exception inside the loop rolls back all of
                                // them together.
                                tr.Commit();
                            }
                            catch (System.Exception ex)
                            {
                                // Any exception, including a failed integer conversion or a
                                // missing field, is shown as a message box and the transaction is
                                // aborted rather than committed.
                                MessageBox.Show(ex.Message);
                                tr.Abort();
                                
                            }                            
                        }
                                              
                    }                    
                }                                
            }
            else
            {
                // The warning text and caption come from the translation loader by key.
                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@CLASS_string28"), AGK_Translation_Loader.I18n.TXT("@CLASS_string29"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }


        }

        
        private void button3_Click(object sender, EventArgs e)
        {
                       
        }
        private void button2_Click(object sender, EventArgs e)
        {
            Remover_Classificacao ();
        }
        private void btnLayers_Click(object sender, EventArgs e)
        {
            // Shows the wait cursor while the layer is classified; it is reset to the default at
            // the end in both branches.
            this.Cursor = Cursors.WaitCursor;
            if (lvGrupos.SelectedItems.Count > 0)
            {
                // Only the first selected row is used: its background colour is converted to an
                // AutoCAD RGB colour and passed, with the layer typed in cbLayers and the row
                // index, to classify_layer.
                Autodesk.AutoCAD.Colors.Color c = Autodesk.AutoCAD.Colors.Color.FromRgb(lvGrupos.SelectedItems[0].BackColor.R, lvGrupos.SelectedItems[0].BackColor.G, lvGrupos.SelectedItems[0].BackColor.B);
                classify_layer(c, cbLayers.Text, lvGrupos.SelectedIndices[0]);
                // The classification list is rebuilt after the layer change.
                monta_lv_classificacao();
            }
            else
            {
                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@CLASS_string28"), AGK_Translation_Loader.I18n.TXT("@CLASS_string29"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            this.Cursor = Cursors.Default;
        }

        private void pctdelCLI_Click(object sender, EventArgs e)
        {
            del_CLI();
        }

        private void pctdelFAZ_Click(object sender, EventArgs e)
        {
            del_FAZ();
        }

        private void pctdelTAL_Click(object sender, EventArgs e)
        {
            del_TAL();
        }

        /// <summary>
        /// Chooses a selection filter and a fixed data string from the selected index of cbTipo,
        /// then hands both to classify_type. With no selection (index -1) or any index outside 0–8,
        /// nothing happens.
        /// </summary>
        private void button4_Click(object sender, EventArgs e)
        {
            Autodesk.AutoCAD.EditorInput.SelectionFilter sf;
                       
            switch (cbTipo.SelectedIndex)
            {
                //FLAG
                case 8:
                    {
                        TypedValue[] tv = new TypedValue[2];
                        // Case 8 selects POINT entities that already carry AGKEXPORT xdata, so
                        // flags are not tested.
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "POINT"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 1);
                        
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        classify_type("0#0#FLAG", "FLG", sf);
                        break;
                    }
                //LINHA AB
                case 1:
                    {
                        // The polyline cases combine entity type, AGKEXPORT presence and DXF group
                        // 70 (the LWPOLYLINE flag word) with <AND and <OR operators; this case
                        // also adds group 90, hence nine entries instead of eight.
                        TypedValue[] tv = new TypedValue[9];
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<AND"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 2);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 3);
                        // Group 70 equal to 0 or 128 means the closed bit (1) is clear, with or
                        // without the linetype-generation bit (128), so only open polylines match.
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 0), 4);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 128), 5);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 6);
                        // Group 90 on an LWPOLYLINE is its vertex count, so this case keeps only
                        // open polylines with exactly two vertices.
                        tv.SetValue(new TypedValue((int)DxfCode.Int32, 2), 7);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "AND>"), 8);
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        classify_type("0#0#LINHA AB", "LAB", sf);
                        break;
                    }
                //ADA
                case 0:
                    {
                        // Case 0 selects every open polyline with AGKEXPORT xdata and passes the
                        // same three-field string that the main handler writes for open polylines.
                        TypedValue[] tv = new TypedValue[8];
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<AND"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 2);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 3);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 0), 4);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 128), 5);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 6);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "AND>"), 7);
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        classify_type("0#0#CURVA", "ADA", sf);
                        break;
                    }
                //CAB
                case 2:
                    {
                        // The filter is the same as in case 0; only the data string and code
                        // passed to classify_type differ.
                        TypedValue[] tv = new TypedValue[8];
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<AND"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 2);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 3);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 0), 4);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 128), 5);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 6);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "AND>"), 7);
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        classify_type("0#0#CURVA AB", "CAB", sf);
                        break;
                    }
                //BEX
                case 3:
                    {
                        // Group 70 equal to 1 or 129 has the closed bit set, so this and the
                        // following polyline cases match only closed polylines.
                        TypedValue[] tv = new TypedValue[8];
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<AND"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 2);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 3);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 1), 4);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 129), 5);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 6);
                        
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "AND>"), 7);
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        classify_type("0#0#0#LIMITE EXTERNO", "BEX", sf);
                        break;
                    }
                //BIN S
                case 4:
                    {
                        TypedValue[] tv = new TypedValue[8];
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<AND"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 2);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 3);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 1), 4);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 129), 5);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 6);

                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "AND>"), 7);
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        // Cases 4 and 5 share the code BIN and the filter; their strings differ
                        // only in the second field, S or N.
                        classify_type("0.0000#S#-501#LIMITE INTERNO", "BIN", sf);
                        break;
                    }
                //BIN N
                case 5:
                    {
                        TypedValue[] tv = new TypedValue[8];
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<AND"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 2);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 3);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 1), 4);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 129), 5);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 6);

                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "AND>"), 7);
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        classify_type("0.0000#N#-501#LIMITE INTERNO", "BIN", sf);
                        break;
                    }
                //HBE
                case 6:
                    {
                        TypedValue[] tv = new TypedValue[8];
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<AND"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 2);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 3);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 1), 4);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 129), 5);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 6);

                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "AND>"), 7);
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        // Cases 6 and 7 use the same closed-polyline filter and differ only in the
                        // four-field string and code passed on.
                        classify_type("0#0#0#CABECEIRA EXTERNA", "HBE", sf);
                        break;
                    }
                //HBI
                case 7:
                    {
                        TypedValue[] tv = new TypedValue[8];
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<AND"), 0);
                        tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                        tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 2);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 3);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 1), 4);
                        tv.SetValue(new TypedValue((int)DxfCode.Int16, 129), 5);
                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 6);

                        tv.SetValue(new TypedValue((int)DxfCode.Operator, "AND>"), 7);
                        sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                        classify_type("0#0#0#CABECEIRA INTERNA", "HBI", sf);
                        break;
                    }
                // Any other index leaves the drawing unchanged.
                default:
                    break;
            }
        }

        /// <summary>
        /// Hides the form and repeatedly asks the user to pick polylines or points that carry
        /// AGKDATA xdata. For each pick it asks for a text and replaces the last '#' field of their
        /// AGKDATA string with it. The loop ends and the form reappears when a selection is
        /// cancelled or returns nothing.
        /// </summary>
        private void button3_Click_1(object sender, EventArgs e)
        {
            using (App.DocumentManager.MdiActiveDocument.LockDocument())
            {
                Document doc = App.DocumentManager.MdiActiveDocument;
                Editor ed = doc.Editor;
                Database db = doc.Database;
                // The form is hidden and focus moved to the drawing view so the user can pick
                // entities on screen.
                this.Hide();
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                bool flag = true;
                // Each pass handles one selection; only a selection status other than OK clears
                // the flag.
                while (flag)
                {
                    ed.WriteMessage(AGK_Translation_Loader.I18n.TXT("@CLASS_string30"));
                    // Top-level filter entries are combined with AND, so this means (LWPOLYLINE or
                    // POINT) that also has AGKDATA xdata.
                    TypedValue[] tv = new TypedValue[5];
                    tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 0);
                    tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                    tv.SetValue(new TypedValue((int)DxfCode.Start, "POINT"), 2);
                    tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 3);
                    tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"), 4);
                    PromptSelectionResult psr;
                    var sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
                    psr = ed.GetSelection(sf);
                    if (psr.Status == PromptStatus.OK)
                    {
                        SelectionSet ss = psr.Value;
                        string lado = "";
                        // Spaces are allowed so the entered text can contain several words.
                        var pr = new PromptStringOptions(AGK_Translation_Loader.I18n.TXT("@CLASS_string31")) { AllowSpaces = true};
                        PromptResult result = ed.GetString(pr);
                        if (result.Status == PromptStatus.OK)
                        { 
                            lado = result.StringResult.ToUpper();                            
                        }
                        // If the text prompt is cancelled or left blank, the picked entities are
                        // not changed and the loop goes straight to the next selection.
                        if (lado.Trim()!="")
                        {
                            using (Transaction tr = db.TransactionManager.StartTransaction())
                            {
                                try
                                {
                                    for (int i = 0; i < ss.Count; i++)
                                    {
                                        ObjectId id = ss.GetObjectIds()[i];
                                        Entity p = tr.GetObject(id, OpenMode.ForWrite) as Entity;
                                        if (p != null)
                                        {
                                            var novo_dado = "";
                                            AddRegAppTableRecord("AGKDATA");
                                            ResultBuffer rb = p.GetXDataForApplication("AGKDATA");
                                            // The selection filter requires AGKDATA xdata, which
                                            // is why the buffer is used without a null check.
                                            var rbe = rb.GetEnumerator();
                                            while (rbe.MoveNext())
                                            {
                                                TypedValue dv = rbe.Current;
                                                if (dv.TypeCode == (int)DxfCode.ExtendedDataAsciiString)
                                                {
                                                    var dadoOriginal = dv.Value.ToString().Split('#');
                                                    // Only the last field is replaced and the others are
                                                    // kept. Example: "0#0#CURVA" with the text "x"
                                                    // becomes fields 0, 0 and X, rejoined as "0#0#X".
                                                    dadoOriginal[dadoOriginal.Count() - 1] = lado.ToUpper();

                                                    foreach (var item in dadoOriginal)
                                                    {
                                                        novo_dado = novo_dado + item + "#";
                                                    }
                                                    // The join above appends '#' after every field, so
                                                    // the final character is removed to drop the
                                                    // trailing separator.
                                                    novo_dado = novo_dado.Substring(0, novo_dado.Length - 1);
                                                }
                                            }
                                            rb.Dispose();
                                            //Cria um novo resultbuffer para atualizar os dados
                                            ResultBuffer rb2 = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, novo_dado));
                                            // The new buffer replaces the entity's AGKDATA xdata
                                            // with the single rebuilt string.
                                            p.XData = rb2;
                                            rb2.Dispose();
                                        }
                                    }
                                    // The confirmation is shown before the commit, so it appears
                                    // once per selection pass, covering all the entities in it.
                                    System.Windows.Forms.MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@CLASS_string32"));
                                    tr.Commit();
                                }
                                catch (Autodesk.AutoCAD.Runtime.Exception er)
                                {
                                    // Only AutoCAD runtime exceptions are caught here; on one, the
                                    // message is shown and the whole selection's changes are
                                    // rolled back.
                                    System.Windows.Forms.MessageBox.Show(er.Message.ToString());
                                    tr.Abort();
                                }
                            }
                        }
                    }
                    else
                    {
                        // Ending the loop here lets the form be shown again below.
                        flag = false;
                    }

                }
                // The form is shown again only after the loop ends, while the document is still
                // locked.
                this.Show();
            }
        }
        /// <summary>
        /// Marks which thematic-map button is active: all five buttons are reset to white first,
        /// then only the one named by BOTAO turns gold. The match is case-sensitive, and an unknown
        /// name leaves all of them white.
        /// </summary>
        public void atu_botoes (string BOTAO)
        {
            btnCFT.BackColor = System.Drawing.Color.White;
            btnGleba.BackColor = System.Drawing.Color.White;
            btnGrupo.BackColor = System.Drawing.Color.White;
            btnNome.BackColor = System.Drawing.Color.White;
            btnTipo.BackColor = System.Drawing.Color.White;
            switch (BOTAO)
            {
                case "CFT":
                    btnCFT.BackColor = System.Drawing.Color.Gold;
                    break;
                case "Gleba":
                    btnGleba.BackColor= System.Drawing.Color.Gold;
                    break;
                case "Grupo":
                    btnGrupo.BackColor = System.Drawing.Color.Gold;
                    break;
                case "Nome":
                    btnNome.BackColor = System.Drawing.Color.Gold;
                    break;
                case "Tipo":
                    btnTipo.BackColor = System.Drawing.Color.Gold;
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// Sets the legend title used for the CFT map, then selects every polyline and point
        /// carrying AGKEXPORT xdata. Only if something is found does it highlight the CFT button
        /// and build the thematic map from that selection.
        /// </summary>
        private void button5_Click(object sender, EventArgs e)
        {
            TITULOLEG = "CLASSIFICAÇÃO DE TALHÕES POR CFT";
            Document doc = App.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            Database db = doc.Database;
            TypedValue[] tv = new TypedValue[5];
            tv.SetValue(new TypedValue((int)DxfCode.Operator, "<OR"), 0);
            tv.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
            tv.SetValue(new TypedValue((int)DxfCode.Start, "POINT"), 2);
            tv.SetValue(new TypedValue((int)DxfCode.Operator, "OR>"), 3);
            tv.SetValue(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), 4);
            PromptSelectionResult psr;
            var sf = new Autodesk.AutoCAD.EditorInput.SelectionFilter(tv);
            // SelectAll does not prompt; when nothing matches, the buttons and map stay as they
            // were, but TITULOLEG has already been changed.
            psr = ed.SelectAll(sf);
            if (psr.Status == PromptStatus.OK)
            {
                atu_botoes("CFT");
                MAPA_TEMATICO(psr, "CFT");
            }
        }
    }
}
