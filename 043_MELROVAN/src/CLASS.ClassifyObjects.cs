/*
 * Tags AutoCAD drawing objects as members of the group selected in the lvGrupos list, by writing
 * extended data under the AGKGROUP, AGKEXPORT and AGKDATA application names and setting each
 * object's color. classify_objects gets its objects in one of two ways: directly from a user
 * selection of polylines and points, or, if that prompt does not return OK, from crossing
 * selections inside closed polylines the user picks. It stops tagging once the group's quantity,
 * vertex or size limit would be passed. classify_layer tags every lightweight polyline on a named
 * layer and checks no limits. Both methods take attribute text from the selected group row in
 * place of the combo boxes, and call AddRegAppTableRecord before any extended-data read or write
 * so that the application name is registered. The two event handlers close the form, and enable
 * the layer controls only while exactly one row is selected.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Resources;
using System.Windows.Forms;
using Autodesk.AutoCAD.Windows;
using AGK_Translation_Loader;

namespace MELROVAN
{
    public partial class CLASS : System.Windows.Forms.Form
    {
        /***********************************************************/
        /*  EVENT: classify_objects                                */
        /*  Description: classify_objects the slected objects.     */
        /***********************************************************/
        /// <summary>
        /// classify_objects the slected objects.
        /// </summary>
        /// 
        public void classify_objects(Autodesk.AutoCAD.Colors.Color COR, int IDX, bool bQTD, double dQTD, bool bTAM, double dTAM, bool bVER, double dVER)
        {
            // The active document is locked for the whole method, because objects are opened for
            // write and the call starts from a modeless form rather than from a command. Every
            // branch runs inside this lock, including the one where the user cancels.
            using (Autodesk.AutoCAD.ApplicationServices.DocumentLock acLckDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument())
            {
                Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Autodesk.AutoCAD.EditorInput.Editor ed = acDoc.Editor;
                Autodesk.AutoCAD.DatabaseServices.Database db = acDoc.Database;

                // The form is hidden so the user can pick in the drawing. It is shown again at the
                // end of the method whatever the selection outcome, unless an exception other than
                // an AutoCAD runtime exception escapes first.
                this.Hide();

                // These hold the totals already recorded for the group: subitem 3 is the object
                // count, 4 the vertex count and 5 the size. A blank cell counts as 0, so a new
                // group starts from zero.
                double dQTD_ant = 0;
                double dVER_ant = 0;
                double dTAM_ant = 0;

                // lvGrupos must have at least one selected row, because the first selected item is
                // read here and again below; with no selection this index throws.
                if (lvGrupos.SelectedItems[0].SubItems[3].Text.Trim() != "")
                {
                    dQTD_ant = Convert.ToDouble(lvGrupos.SelectedItems[0].SubItems[3].Text.Trim());
                }
                if (lvGrupos.SelectedItems[0].SubItems[4].Text.Trim() != "")
                {
                    dVER_ant = Convert.ToDouble(lvGrupos.SelectedItems[0].SubItems[4].Text.Trim());
                }
                if (lvGrupos.SelectedItems[0].SubItems[5].Text.Trim() != "")
                {
                    dTAM_ant = Convert.ToDouble(lvGrupos.SelectedItems[0].SubItems[5].Text.Trim());
                }

                // Return focus to the AutoCAD drawing window
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                // bArea records which selection path was taken. When it is true, the objects to
                // tag come from Id_itens instead of from the final selection set.
                bool bArea = false;
                ed.WriteMessage(I18n.TXT("@CLASS_string24"));
                // The first prompt accepts only lightweight polylines and points, combined with an
                // OR clause.
                Autodesk.AutoCAD.DatabaseServices.TypedValue[] acTypValAr = new Autodesk.AutoCAD.DatabaseServices.TypedValue[4];
                acTypValAr.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "<OR"), 0);
                acTypValAr.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Start, "LWPOLYLINE"), 1);
                acTypValAr.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Start, "POINT"), 2);
                acTypValAr.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "OR>"), 3);
                Autodesk.AutoCAD.EditorInput.SelectionFilter acSelFtrPoly = new Autodesk.AutoCAD.EditorInput.SelectionFilter(acTypValAr);
                // Any status other than OK, such as a cancel or an empty pick, switches the method
                // to area mode below instead of ending it.
                Autodesk.AutoCAD.EditorInput.PromptSelectionResult resPoly = ed.GetSelection(acSelFtrPoly);
                // Id_itens collects every object found inside the picked areas. It is not
                // de-duplicated, so an object inside two areas appears twice.
                List<Autodesk.AutoCAD.DatabaseServices.ObjectId> Id_itens = new List<Autodesk.AutoCAD.DatabaseServices.ObjectId>();

                if (resPoly.Status != Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
                {
                    // In area mode the user picks boundary polylines, and everything they cross or
                    // enclose becomes the input.
                    bArea = true;
                    ed.WriteMessage(I18n.TXT("@CLASS_string25"));
                    // This filter matches lightweight polylines whose flag group (DxfCode.Int16,
                    // code 70) equals exactly 1 or 129. Both values have the closed bit set, so
                    // only closed boundaries can be picked.
                    Autodesk.AutoCAD.DatabaseServices.TypedValue[] acTypValAr1 = new Autodesk.AutoCAD.DatabaseServices.TypedValue[7];
                    acTypValAr1.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "<AND"), 0);
                    acTypValAr1.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Start, "LWPOLYLINE"), 1);
                    acTypValAr1.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "<OR"), 2);
                    acTypValAr1.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Int16, 1), 3);
                    acTypValAr1.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Int16, 129), 4);
                    acTypValAr1.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "OR>"), 5);
                    acTypValAr1.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "AND>"), 6);
                    acSelFtrPoly = new Autodesk.AutoCAD.EditorInput.SelectionFilter(acTypValAr1);
                    resPoly = ed.GetSelection(acSelFtrPoly);

                    // If the boundary prompt is also cancelled, resPoly stays non-OK, the tagging
                    // block below is skipped, and the form is simply shown again.
                    if (resPoly.Status == Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
                    {
                        Autodesk.AutoCAD.EditorInput.SelectionSet acSSetTotal = resPoly.Value;
                        // This transaction only reads the boundary polylines. The objects found
                        // inside them are opened later, in the second transaction.
                        Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction();
                        Autodesk.AutoCAD.Geometry.Point3dCollection Cs_Points = new Autodesk.AutoCAD.Geometry.Point3dCollection();

                        using (acTrans)
                        {
                            try
                            {
                                // GetObjectIds() is called again on every pass and indexed by i.
                                // The array it returns matches Count, so i stays in range.
                                for (int i = 0; i < acSSetTotal.Count; i++)
                                {
                                    Autodesk.AutoCAD.DatabaseServices.ObjectId acObjIdPoly = acSSetTotal.GetObjectIds()[i];
                                    // The as cast leaves acEntPoly null for anything that is not a
                                    // Polyline, and such objects are skipped.
                                    Autodesk.AutoCAD.DatabaseServices.Polyline acEntPoly = acTrans.GetObject(acObjIdPoly, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Polyline;
                                    if (acEntPoly != null)
                                    {

                                        // A fresh point collection is built for each boundary, so
                                        // the vertices of one area never leak into the polygon of
                                        // the next.
                                        Cs_Points = new Autodesk.AutoCAD.Geometry.Point3dCollection();
                                        for (int j = 0; j < acEntPoly.NumberOfVertices; j++)
                                        {
                                            // Repeated vertices are dropped, so each point appears
                                            // once in the polygon given to the crossing selection.
                                            // Each vertex is converted from world to current UCS
                                            // coordinates before being compared and added.
                                            if (!Cs_Points.Contains(acEntPoly.GetPoint3dAt(j).TransformBy(ed.CurrentUserCoordinateSystem.Inverse())))
                                            {
                                                Cs_Points.Add(acEntPoly.GetPoint3dAt(j).TransformBy(ed.CurrentUserCoordinateSystem.Inverse()));
                                            }
                                        }

                                        // Inside each area the same polyline-or-point filter is
                                        // used as for a direct pick.
                                        Autodesk.AutoCAD.DatabaseServices.TypedValue[] acTypValAr2 = new Autodesk.AutoCAD.DatabaseServices.TypedValue[4];
                                        acTypValAr2.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "<OR"), 0);
                                        acTypValAr2.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Start, "LWPOLYLINE"), 1);
                                        acTypValAr2.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Start, "POINT"), 2);
                                        acTypValAr2.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Operator, "OR>"), 3);
                                        acSelFtrPoly = new Autodesk.AutoCAD.EditorInput.SelectionFilter(acTypValAr2);
                                        // The crossing polygon also returns objects that only
                                        // touch the boundary. For example, a point lying on a side
                                        // of the area is included.
                                        resPoly = ed.SelectCrossingPolygon(Cs_Points, acSelFtrPoly);
                                        // resPoly is overwritten on every boundary. After the loop
                                        // it holds the result of the last crossing selection, and
                                        // that result decides below whether tagging runs.
                                        if (resPoly.Status == Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
                                        {
                                            Autodesk.AutoCAD.EditorInput.SelectionSet acSSetPoly = resPoly.Value;

                                            for (int j = 0; j < acSSetPoly.Count; j++)
                                            {
                                                Autodesk.AutoCAD.DatabaseServices.ObjectId acObjIdDesti = acSSetPoly.GetObjectIds()[j];
                                                // Only ids are kept here; the objects are opened for
                                                // write later, in the tagging transaction.
                                                Id_itens.Add(acObjIdDesti);
                                            }
                                        }
                                    }
                                }
                                // Nothing is changed in this transaction; the commit just ends the
                                // read.
                                acTrans.Commit();
                            }
                            catch (Autodesk.AutoCAD.Runtime.Exception er)
                            {
                                // An AutoCAD runtime error in the area pass is reported in a
                                // message box, and the transaction is aborted. Ids already added
                                // to Id_itens remain in the list.
                                MessageBox.Show(er.Message.ToString());
                                acTrans.Abort();
                            }
                        }
                    }
                }

                // In direct mode this checks the user's selection. In area mode it checks the last
                // crossing selection, so an area set with an empty last area tags nothing.
                if (resPoly.Status == Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
                {
                    Autodesk.AutoCAD.EditorInput.SelectionSet acSSetTotal = resPoly.Value;
                    Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction();

                    using (acTrans)
                    {
                        try
                        {
                            // Direct mode tags the picked ids. Area mode replaces them with the
                            // accumulated Id_itens; acSSetTotal is used only for its ids.
                            List<Autodesk.AutoCAD.DatabaseServices.ObjectId> ids = acSSetTotal.GetObjectIds().ToList();
                            if (bArea)
                            {
                                ids = Id_itens.ToList();
                            }

                            // The four export attributes default to the combo boxes. Each one is
                            // replaced by subitems 6 to 9 of the group row when that cell is not
                            // blank.
                            string Cir = cbCLI.Text;
                            string fas = cbFAZ.Text;
                            string talh = cbTAL.Text;
                            string barr = cbGLE.Text;

                            if (lvGrupos.SelectedItems[0].SubItems[6].Text.Trim() != "")
                            {
                                Cir = lvGrupos.SelectedItems[0].SubItems[6].Text.Trim();
                            }
                            if (lvGrupos.SelectedItems[0].SubItems[7].Text.Trim() != "")
                            {
                                fas = lvGrupos.SelectedItems[0].SubItems[7].Text.Trim();
                            }
                            if (lvGrupos.SelectedItems[0].SubItems[8].Text.Trim() != "")
                            {
                                talh = lvGrupos.SelectedItems[0].SubItems[8].Text.Trim();
                            }
                            if (lvGrupos.SelectedItems[0].SubItems[9].Text.Trim() != "")
                            {
                                barr = lvGrupos.SelectedItems[0].SubItems[9].Text.Trim();
                            }

                            // These count only objects newly joining group IDX in this call. They
                            // are added to the stored totals read above when the limits are
                            // tested.
                            double dQTD_atual = 0;
                            double dVER_atual = 0;
                            double dTAM_atual = 0;

                            // Objects are processed in order. A limit break ends the loop, but
                            // objects tagged before it are still committed below.
                            for (int i = 0; i < ids.Count; i++)
                            {
                                Autodesk.AutoCAD.DatabaseServices.ObjectId acObjId = ids[i];
                                // Each object is opened for write in this one transaction. A
                                // duplicate id therefore returns the same object, which already
                                // carries the AGKGROUP value written on its first pass.
                                Autodesk.AutoCAD.DatabaseServices.DBObject acEnt = acTrans.GetObject(acObjId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite);
                                Autodesk.AutoCAD.DatabaseServices.Polyline acPoly = null;
                                Autodesk.AutoCAD.DatabaseServices.Entity acEnt2 = acEnt as Autodesk.AutoCAD.DatabaseServices.Entity;
                                // Tip is the type code appended to the export string. It stays ADA
                                // for open polylines, becomes BEX for closed ones, and FLG for
                                // anything that is not a Polyline.
                                string Tip = "ADA";
                                // ID_ANT is the group number the object already carries, or -1 if
                                // it has none. An object already in group IDX adds nothing to the
                                // totals.
                                int ID_ANT = -1;

                                // The name is registered before the read, so that the write
                                // further down uses an existing application name.
                                AddRegAppTableRecord("AGKGROUP");
                                Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb = acEnt.GetXDataForApplication("AGKGROUP");
                                if (rb != null)
                                {
                                    foreach (Autodesk.AutoCAD.DatabaseServices.TypedValue tv in rb)
                                    {
                                        if (tv.TypeCode == (int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString)
                                        {
                                            // Only the first ASCII string in the AGKGROUP data is
                                            // read. It is parsed as an integer group index, and a
                                            // non-numeric value there throws a FormatException.
                                            ID_ANT = Convert.ToInt32(tv.Value.ToString());
                                            break;
                                        }
                                    }
                                }

                                // Example: an object already tagged with IDX 3 and reclassified
                                // into group 3 is not counted again, but the same object moved
                                // into group 4 is counted.
                                if (IDX != ID_ANT)
                                {
                                    dQTD_atual++;
                                }

                                // The exact runtime type name is compared, so subclasses of
                                // Polyline fall through to the FLG branch.
                                if (acEnt.GetType().ToString() == "Autodesk.AutoCAD.DatabaseServices.Polyline")
                                {
                                    acPoly = acEnt as Autodesk.AutoCAD.DatabaseServices.Polyline;

                                    if (acPoly.Closed)
                                    {
                                        Tip = "BEX";
                                    }

                                    // A polyline adds all its vertices to the running count. For
                                    // example, a closed rectangle adds 4.
                                    if (IDX != ID_ANT)
                                    {
                                        dVER_atual = dVER_atual + acPoly.NumberOfVertices;
                                    }
                                }
                                else
                                {
                                    // A non-polyline object, here a point, counts as a single
                                    // vertex.
                                    Tip = "FLG";
                                    if (IDX != ID_ANT)
                                    {
                                        dVER_atual++;
                                    }
                                }


                                // Limits are tested only for newly added objects. Reclassifying an
                                // object within its own group can never trip them.
                                if (IDX != ID_ANT)
                                {
                                    // Example: 8 objects stored and a limit of 10. The third new
                                    // object makes 8 + 3 = 11 > 10, so the warning is shown and
                                    // the loop stops before that object is tagged.
                                    if (bQTD && dQTD_ant + dQTD_atual > dQTD)
                                    {
                                        MessageBox.Show(I18n.TXT("@CLASS_string60") + dQTD.ToString("0") + I18n.TXT("@CLASS_string66"), I18n.TXT("@CLASS_string61"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                        break;
                                    }

                                    // The vertex limit works the same way, but on the stored
                                    // vertex total plus the vertices counted so far in this call.
                                    if (bVER && dVER_ant + dVER_atual > dVER)
                                    {
                                        MessageBox.Show(I18n.TXT("@CLASS_string62") + dVER.ToString("0") + I18n.TXT("@CLASS_string66"), I18n.TXT("@CLASS_string63"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                        break;
                                    }

                                    // The size is recomputed each time from the running object and
                                    // vertex counts of this call only, truncated to integers and
                                    // treated as polygon geometry. It is then added to the stored
                                    // size.
                                    if (bTAM)
                                    {
                                        dTAM_atual = Teltano.GeoAPI.Utils.ShapefileSize(Convert.ToInt32(Math.Truncate(dQTD_atual)), Convert.ToInt32(Math.Truncate(dVER_atual)), Teltano.GeoAPI.GeometryType.Polygon);

                                        // The size limit is reported in kilobytes. Exceeding it
                                        // stops the loop just as the other two limits do.
                                        if (dTAM_ant + dTAM_atual > dTAM)
                                        {
                                            MessageBox.Show(I18n.TXT("@CLASS_string64") + dTAM.ToString("0") + " kb" + I18n.TXT("@CLASS_string66"), I18n.TXT("@CLASS_string65"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                            break;
                                        }
                                    }
                                }

                                // Only entities get tagged and recolored. A DBObject that is not
                                // an Entity is opened but left unchanged.
                                if (acEnt2 != null)
                                {
                                    // Extended data can only be attached under a registered
                                    // application name, so each of the three names is ensured
                                    // right before its buffer is written.
                                    AddRegAppTableRecord("AGKGROUP");
                                    rb = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                    (
                                       new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKGROUP"),
                                       new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, IDX.ToString())
                                    );
                                    // The group index is stored as text. That is the same form the
                                    // read above parses back into ID_ANT.
                                    acEnt.XData = rb;
                                    // Color is applied to show group membership in the drawing.
                                    // The second assignment further down sets the same value
                                    // again.
                                    acEnt2.Color = COR;
                                    rb.Dispose();

                                    AddRegAppTableRecord("AGKEXPORT");
                                    // The export record joins circuit, phase, plot and the fourth
                                    // attribute with # separators, then the type code. For
                                    // example, with all four cells blank in the row and combo
                                    // values A, B, C and D on a closed polyline, the record is
                                    // "A#B#C#D#BEX".
                                    rb = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                    (
                                       new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKEXPORT"),
                                       new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, Cir + "#" + fas + "#" + talh + "#" + barr + "#" + Tip)
                                    );
                                    // This buffer is a separate assignment under the AGKEXPORT
                                    // name, written after the AGKGROUP buffer.
                                    acEnt.XData = rb;
                                    acEnt2.Color = COR;
                                    rb.Dispose();

                                    // The AGKDATA text depends on the shape: closed polylines get
                                    // a four-field record, open polylines and other entities get
                                    // three fields.
                                    if (acPoly != null)
                                    {
                                        if (acPoly.Closed)
                                        {
                                            // Closed polylines are marked with the
                                            // external-boundary label.
                                            AddRegAppTableRecord("AGKDATA");
                                            Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb1 = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                            (
                                               new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                               new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, "0#0#0#LIMITE EXTERNO")
                                            );
                                            acPoly.XData = rb1;
                                            rb1.Dispose();
                                        }
                                        else
                                        {
                                            // Open polylines are marked as curves.
                                            AddRegAppTableRecord("AGKDATA");
                                            Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb1 = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                            (
                                               new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                               new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, "0#0#CURVA")
                                            );
                                            acPoly.XData = rb1;
                                            rb1.Dispose();
                                        }
                                    }
                                    else
                                    {
                                        // Anything that is not a Polyline, in practice a point
                                        // given the selection filters, is marked as a flag.
                                        AddRegAppTableRecord("AGKDATA");
                                        Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb1 = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                        (
                                           new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                           new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, "0#0#FLAG")
                                        );
                                        acEnt.XData = rb1;
                                        rb1.Dispose();
                                    }
                                }
                            }

                            // The commit runs after a limit break too, so partial tagging is kept,
                            // while the stored totals in lvGrupos are not updated here.
                            acTrans.Commit();
                        }
                        catch (Autodesk.AutoCAD.Runtime.Exception er)
                        {
                            // An AutoCAD runtime error anywhere in the loop aborts the whole
                            // transaction, so none of this call's tags survive.
                            MessageBox.Show(er.Message.ToString());
                            acTrans.Abort();
                        }
                    }
                }

                // The form is shown again after both the success path and the cancelled path.
                base.Show();
            }
        }

        /***********************************************************/
        /*  EVENT: classify_layer                                  */
        /*  Description: classify_layer the slected objects.       */
        /***********************************************************/
        /// <summary>
        /// classify_layer the slected objects.
        /// </summary>
        /// 
        public void classify_layer(Autodesk.AutoCAD.Colors.Color COR, string NOMELAYER, int IDX)
        {
            // Unlike classify_objects, this method neither hides the form nor prompts the user. It
            // only locks the document for writing.
            using (Autodesk.AutoCAD.ApplicationServices.DocumentLock acLckDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument())
            {
                Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Autodesk.AutoCAD.EditorInput.Editor ed = acDoc.Editor;
                Autodesk.AutoCAD.DatabaseServices.Database db = acDoc.Database;

                // The filter selects lightweight polylines on the layer named NOMELAYER, with both
                // conditions required.
                Autodesk.AutoCAD.DatabaseServices.TypedValue[] acTypValAr = new Autodesk.AutoCAD.DatabaseServices.TypedValue[2];
                acTypValAr.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.Start, "LWPOLYLINE"), 0);
                acTypValAr.SetValue(new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.LayerName, NOMELAYER), 1);
                Autodesk.AutoCAD.EditorInput.SelectionFilter acSelFtrPoly = new Autodesk.AutoCAD.EditorInput.SelectionFilter(acTypValAr);
                // SelectAll searches the whole drawing without prompting. A layer with no such
                // polylines gives a non-OK status, and then nothing is changed.
                Autodesk.AutoCAD.EditorInput.PromptSelectionResult resPoly = ed.SelectAll(acSelFtrPoly);

                if (resPoly.Status == Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
                {
                    Autodesk.AutoCAD.EditorInput.SelectionSet acSSetTotal = resPoly.Value;
                    Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction();

                    using (acTrans)
                    {
                        try
                        {
                            // As in classify_objects, the selected group row's subitems 6 to 9
                            // override the combo boxes, so a selected row in lvGrupos is required.
                            string Cir = cbCLI.Text;
                            string fas = cbFAZ.Text;
                            string talh = cbTAL.Text;
                            string barr = cbGLE.Text;

                            if (lvGrupos.SelectedItems[0].SubItems[6].Text.Trim() != "")
                            {
                                Cir = lvGrupos.SelectedItems[0].SubItems[6].Text.Trim();
                            }
                            if (lvGrupos.SelectedItems[0].SubItems[7].Text.Trim() != "")
                            {
                                fas = lvGrupos.SelectedItems[0].SubItems[7].Text.Trim();
                            }
                            if (lvGrupos.SelectedItems[0].SubItems[8].Text.Trim() != "")
                            {
                                talh = lvGrupos.SelectedItems[0].SubItems[8].Text.Trim();
                            }
                            if (lvGrupos.SelectedItems[0].SubItems[9].Text.Trim() != "")
                            {
                                barr = lvGrupos.SelectedItems[0].SubItems[9].Text.Trim();
                            }

                            // Every object found is tagged. No group counts or limits are read or
                            // checked here, and objects already in another group are overwritten.
                            for (int i = 0; i < acSSetTotal.Count; i++)
                            {
                                Autodesk.AutoCAD.DatabaseServices.ObjectId acObjId = acSSetTotal.GetObjectIds()[i];
                                Autodesk.AutoCAD.DatabaseServices.DBObject acEnt = acTrans.GetObject(acObjId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite);
                                Autodesk.AutoCAD.DatabaseServices.Polyline acPoly = null;
                                Autodesk.AutoCAD.DatabaseServices.Entity acEnt2 = acEnt as Autodesk.AutoCAD.DatabaseServices.Entity;
                                // The same type codes apply as in classify_objects: ADA for open
                                // polylines, BEX for closed ones, FLG otherwise.
                                string Tip = "ADA";

                                if (acEnt.GetType().ToString() == "Autodesk.AutoCAD.DatabaseServices.Polyline")
                                {
                                    acPoly = acEnt as Autodesk.AutoCAD.DatabaseServices.Polyline;
                                    if (acPoly.Closed)
                                    {
                                        Tip = "BEX";
                                    }
                                }
                                else
                                {
                                    Tip = "FLG";
                                }

                                // The tagging sequence matches classify_objects: group index, then
                                // export record, then the shape-dependent AGKDATA record, with the
                                // color set to COR.
                                if (acEnt2 != null)
                                {
                                    AddRegAppTableRecord("AGKGROUP");
                                    Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                    (
                                       new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKGROUP"),
                                       new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, IDX.ToString())
                                    );
                                    acEnt.XData = rb;
                                    acEnt2.Color = COR;
                                    rb.Dispose();

                                    AddRegAppTableRecord("AGKEXPORT");
                                    rb = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                    (
                                       new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKEXPORT"),
                                       new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, Cir + "#" + fas + "#" + talh + "#" + barr + "#" + Tip)
                                    );
                                    acEnt.XData = rb;
                                    acEnt2.Color = COR;
                                    rb.Dispose();

                                    if (acPoly != null)
                                    {
                                        if (acPoly.Closed)
                                        {
                                            AddRegAppTableRecord("AGKDATA");
                                            Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb1 = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                            (
                                               new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                               new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, "0#0#0#LIMITE EXTERNO")
                                            );
                                            acPoly.XData = rb1;
                                            rb1.Dispose();
                                        }
                                        else
                                        {
                                            AddRegAppTableRecord("AGKDATA");
                                            Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb1 = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                            (
                                               new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                               new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, "0#0#CURVA")
                                            );
                                            acPoly.XData = rb1;
                                            rb1.Dispose();
                                        }
                                    }
                                    else
                                    {
                                        AddRegAppTableRecord("AGKDATA");
                                        Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb1 = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                                        (
                                           new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                           new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, "0#0#FLAG")
                                        );
                                        acEnt.XData = rb1;
                                        rb1.Dispose();
                                    }
                                }
                            }

                            // All objects are committed together in one transaction. The screen is
                            // then refreshed so the new colors appear without further user action.
                            acTrans.Commit();
                            ed.UpdateScreen();
                        }
                        catch (Autodesk.AutoCAD.Runtime.Exception er)
                        {
                            // A runtime error aborts every change made in this call.
                            MessageBox.Show(er.Message.ToString());
                            acTrans.Abort();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Enables Regapp (Extended Data)
        /// </summary>
        /// <param name="regAppName"></param>
        private static void AddRegAppTableRecord(string regAppName)
        {
            // Get the current document and database, and start a transaction
            Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            // Only the database is used; the editor reference is never used.
            Autodesk.AutoCAD.EditorInput.Editor acDocEd = acDoc.Editor;
            Autodesk.AutoCAD.DatabaseServices.Database acCurDb = acDoc.Database;

            // Start a transaction
            Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acDoc.TransactionManager.StartTransaction();

            // This transaction is started on the document's transaction manager while the caller's
            // transaction is still open, so it nests inside it. If the outer transaction aborts,
            // the new record is rolled back with it.
            using (acTrans)
            {
                // Open the Registered Applications table for read
                Autodesk.AutoCAD.DatabaseServices.RegAppTable acRegAppTbl = acTrans.GetObject(acCurDb.RegAppTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.RegAppTable;

                // Calling this repeatedly with the same name is harmless, because the table is
                // opened for write and changed only when the name is missing.
                if (!acRegAppTbl.Has(regAppName))
                {
                    // The table was opened for read, so it has to be upgraded before a record can
                    // be added.
                    acRegAppTbl.UpgradeOpen();

                    // Define the new regapp 
                    Autodesk.AutoCAD.DatabaseServices.RegAppTableRecord acRegAppTblRec = new Autodesk.AutoCAD.DatabaseServices.RegAppTableRecord();
                    acRegAppTblRec.Name = regAppName;

                    // Add the new regapp table record to the regapp table and the transaction
                    acRegAppTbl.Add(acRegAppTblRec);
                    // The new record must be registered with the transaction so that the commit
                    // writes it to the database.
                    acTrans.AddNewlyCreatedDBObject(acRegAppTblRec, true);
                }

                // Commit and dispose of the transaction
                acTrans.Commit();
            }
        }

        /// <summary>
        /// Close
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnSair_Click(object sender, System.EventArgs e)
        {
            // Setting Cancel tells any caller that used ShowDialog that the form was dismissed
            // without a result.
            DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Close();
            // Focus goes back to the drawing window so the user can continue working there right
            // after the form closes.
            Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
        }

        /// <summary>
        /// List view selected
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void lvGrupos_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // The layer controls act on one group at a time. They are enabled only with exactly
            // one selected row, which also ensures SelectedItems[0] exists when they are used.
            if (lvGrupos.SelectedItems.Count == 1)
            {
                cbLayers.Enabled = true;
                btnLayers.Enabled = true;
            }
            else
            {
                cbLayers.Enabled = false;
                btnLayers.Enabled = false;
            }
        }
    }
}
