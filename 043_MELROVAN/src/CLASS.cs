/*
 * Adds AutoCAD commands and form actions that select drawing entities and write extended data
 * (xdata) strings onto them under the AGKDATA, AGKEXPORT and AGKGROUP application names.
 * SelectByPolyline picks a polyline and selects everything its outline crosses, leaving the result
 * as the pick-first selection. classify_type and classify_subdivide share one pattern: lock the
 * document, hide the form, prompt for a filtered selection, and rewrite xdata inside one
 * transaction that is aborted on an AutoCAD exception, then show the form again.
 * classify_subdivide also splits the selection, in picking order, into consecutive batches bounded
 * by object count, vertex count or an estimated size. Each batch gets a free group index and
 * colour taken from the lvGrupos list view.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Colors;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;

namespace MELROVAN
{
    public partial class CLASS : System.Windows.Forms.Form
    {
        /// <summary>
        /// Command that lets the user pick a polyline and selects the objects its outline crosses;
        /// the drawing itself is not modified.
        /// </summary>
        [CommandMethod("SelectByPolyline")]
        public void SelectByPolyline()
        {
            // Get the current document and database
            Autodesk.AutoCAD.ApplicationServices.Document doc =
              Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor ed = doc.Editor;

            // Ask the user to select the polyline for the filter
            PromptEntityOptions opt =
              new PromptEntityOptions("\nSelect polyline: ");
            // AddAllowedClass with exact match true accepts only Polyline itself, and any other
            // pick shows the reject message and asks again.
            opt.SetRejectMessage("Must be a polyline.");
            opt.AddAllowedClass(typeof(Polyline), true);
            PromptEntityResult res = ed.GetEntity(opt);
            // Cancel or an empty pick leaves without selecting anything.
            if (res.Status != PromptStatus.OK)
                return;

            // Create a collection containing the polyline points
            Point3dCollection pts = new Point3dCollection();
            // Polyline vertices come back in world coordinates, but editor selection methods take
            // points in the current UCS, so each vertex is mapped through the inverse UCS matrix.
            Matrix3d mat = ed.CurrentUserCoordinateSystem.Inverse();
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                // The polyline is only read, so committing just ends the transaction without
                // changes.
                Polyline poly = (Polyline)tr.GetObject(res.ObjectId, OpenMode.ForRead);
                for (int i = 0; i < poly.NumberOfVertices; i++)
                    pts.Add(poly.GetPoint3dAt(i).TransformBy(mat));
                tr.Commit();
            }
            // Zoom to the drawing extents
            dynamic acadApp = Application.AcadApplication;
            acadApp.ZoomExtents();

            // Select objects crossed by the polyline
            PromptSelectionResult selRes =
              ed.SelectCrossingPolygon(pts);

            // Need to clean up: ZOOM
            acadApp.ZoomPrevious();

            // Status is OK only when at least one object was found.
            if (selRes.Status == PromptStatus.OK)
            {
                ed.WriteMessage(
                "\nNumber of selected objects = {0}",
                selRes.Value.Count
                );

                // Highlight the objects found
                ed.SetImpliedSelection(selRes.Value);
            }
            else
            {
                // Any other status, such as an empty result, only prints this message.
                ed.WriteMessage("\nNone object selected");
            }
        }

        /// <summary>
        /// Command that opens a new instance of this form each time it runs; because the dialog is
        /// modeless, the classify methods lock the document themselves.
        /// </summary>
        [Autodesk.AutoCAD.Runtime.CommandMethodAttribute("k6145517164640")]
        public static void kcla()
        {
            Application.ShowModelessDialog(new CLASS());
        }

        /// <summary>
        /// Writes STRDATA as the AGKDATA string of each selected entity and replaces the last
        /// '#'-separated field of its AGKEXPORT string with SFX in upper case; the caller supplies
        /// the selection filter.
        /// </summary>
        public void classify_type(string STRDATA, string SFX, SelectionFilter acSelFtr)
        {
            // The lock is required because this runs from a modeless form rather than from a
            // command context; it is released when the using block ends.
            using (DocumentLock doclck = Application.DocumentManager.MdiActiveDocument.LockDocument())
            {
                Autodesk.AutoCAD.ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
                Editor ed = acDoc.Editor;
                Database acCurDb;
                acCurDb = acDoc.Database;
                // Hiding the form and moving focus to the drawing lets the user pick objects; the
                // form is shown again after the selection work.
                Hide();
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                // The prompt text is looked up by key through the translation loader.
                ed.WriteMessage(AGK_Translation_Loader.I18n.TXT("@CLASS_string23"));

                PromptSelectionResult acSSPrompt;
                // A cancelled or empty selection skips straight to showing the form again.
                acSSPrompt = ed.GetSelection(acSelFtr);
                if (acSSPrompt.Status == PromptStatus.OK)
                {
                    SelectionSet acSSet;
                    acSSet = acSSPrompt.Value;
                    Transaction acTrans = acCurDb.TransactionManager.StartTransaction();

                    using (acTrans)
                    {
                        try
                        {
                            List<ObjectId> objectIds = acSSet.GetObjectIds().ToList();
                            for (int i = 0; i < objectIds.Count; i++)
                            {
                                ObjectId acObjId = objectIds[i];
                                // Objects that are not entities come back null from the as-cast
                                // and are skipped.
                                Entity pTestEnt = acTrans.GetObject(acObjId, OpenMode.ForWrite) as Entity;
                                if (pTestEnt != null)
                                {
                                    // An application name must be registered in the RegApp table
                                    // before xdata can be attached under it.
                                    AddRegAppTableRecord("AGKDATA");
                                    Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, STRDATA));
                                    // Assigning XData replaces only the data of the application
                                    // named in the buffer and leaves other applications' xdata on
                                    // the entity.
                                    pTestEnt.XData = rb;
                                    rb.Dispose();

                                    // Receives the rebuilt AGKEXPORT string.
                                    string LI_XDA = "";

                                    AddRegAppTableRecord("AGKEXPORT");
                                    Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb0 = pTestEnt.GetXDataForApplication("AGKEXPORT");
                                    ResultBufferEnumerator rbEnum = rb0.GetEnumerator();
                                    while (rbEnum.MoveNext())
                                    {
                                        TypedValue acTypValDia = rbEnum.Current;

                                        // Only the ASCII string entries carry the '#'-separated
                                        // fields; the application-name entry is skipped.
                                        if (acTypValDia.TypeCode == (int)(DxfCode.ExtendedDataAsciiString))
                                        {
                                            // Troca final do AGKEXPORT
                                            string[] LS_AGKEXP = acTypValDia.Value.ToString().Split('#');
                                            // Example: "A#B#C#D#BEX" with SFX "flg" splits into
                                            // five fields, the last becomes "FLG", and joining
                                            // gives "A#B#C#D#FLG#" before the trailing '#' is
                                            // trimmed.
                                            LS_AGKEXP[LS_AGKEXP.Count() - 1] = SFX.ToUpper();
                                            foreach (string strVar in LS_AGKEXP)
                                            {
                                                LI_XDA = LI_XDA + strVar + "#";
                                            }
                                            LI_XDA = LI_XDA.Substring(0, LI_XDA.Length - 1);
                                        }
                                    }
                                    rb0.Dispose();

                                    AddRegAppTableRecord("AGKEXPORT");
                                    // The rebuilt string is written back under AGKEXPORT,
                                    // replacing the old value.
                                    Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb1 = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, LI_XDA));
                                    pTestEnt.XData = rb1;
                                    rb1.Dispose();



                                }

                            }
                            // Committing only after the loop means an AutoCAD exception on any
                            // entity aborts the whole transaction, so no entity keeps a partial
                            // change.
                            acTrans.Commit();
                        }
                        catch (Autodesk.AutoCAD.Runtime.Exception ex)
                        {
                            // The error message is shown to the user before the transaction is
                            // rolled back.
                            System.Windows.Forms.MessageBox.Show(ex.Message.ToString());
                            acTrans.Abort();
                        }
                    }
                }
                Show();
            }
        }

        /// <summary>
        /// Each Boolean turns on one limit per batch: dQTD caps the object count, dVER caps the
        /// summed vertex count, and dTAM caps the size that ShapefileSize estimates for the batch's
        /// counts.
        /// </summary>
        public void classify_subdivide(Boolean bQTD, Double dQTD, Boolean bTAM, Double dTAM, Boolean bVER, Double dVER)
        {
            // At least one limit must be enabled; otherwise only the information box below is
            // shown.
            if (bQTD || bTAM || bVER)
            {
                // grupos holds the list-view row indices whose fourth column is blank, treated as
                // free groups, and cores holds each such row's first-column background colour at
                // the same position.
                List<int> grupos = new List<int>();
                List<Autodesk.AutoCAD.Colors.Color> cores = new List<Autodesk.AutoCAD.Colors.Color>();
                // lvGrupos must contain at least 550 items, or indexing throws.
                for (int i = 0; i < 550; i++)
                {
                    if (lvGrupos.Items[i].SubItems[3].Text.Trim() == "")
                    {
                        grupos.Add(i);
                        System.Drawing.Color net = lvGrupos.Items[i].SubItems[0].BackColor;
                        // Converts the WinForms RGB colour to an AutoCAD true colour.
                        cores.Add(Autodesk.AutoCAD.Colors.Color.FromRgb(net.R, net.G, net.B));
                    }
                }

                using (DocumentLock doclck = Application.DocumentManager.MdiActiveDocument.LockDocument())
                {
                    Autodesk.AutoCAD.ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
                    Editor ed = acDoc.Editor;
                    Database acCurDb;
                    acCurDb = acDoc.Database;
                    Hide();
                    // dbTam is never changed, so the size check compares the batch estimate dzTAM
                    // alone against dTAM.
                    double dbTam = 0;
                    Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                    ed.WriteMessage(AGK_Translation_Loader.I18n.TXT("@CLASS_string24"));

                    // The filter accepts lightweight polylines or points; the DXF name LWPOLYLINE
                    // corresponds to the Polyline class.
                    TypedValue[] acTypVal = new TypedValue[4];
                    acTypVal.SetValue(new TypedValue((int)(DxfCode.Operator), "<OR"), 0);
                    acTypVal.SetValue(new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), 1);
                    acTypVal.SetValue(new TypedValue((int)DxfCode.Start, "POINT"), 2);
                    acTypVal.SetValue(new TypedValue((int)(DxfCode.Operator), "OR>"), 3);
                    SelectionFilter acSelFtr;
                    acSelFtr = new SelectionFilter(acTypVal);

                    PromptSelectionResult acSSPrompt;
                    acSSPrompt = ed.GetSelection(acSelFtr);

                    if (acSSPrompt.Status == PromptStatus.OK)
                    {
                        SelectionSet acSSet;
                        acSSet = acSSPrompt.Value;
                        Transaction acTrans = acCurDb.TransactionManager.StartTransaction();

                        using (acTrans)
                        {
                            try
                            {
                                List<ObjectId> objectIds = acSSet.GetObjectIds().ToList();

                                // The four combo box texts form the first four fields of every
                                // AGKEXPORT string written below.
                                string CAA = cbCLI.Text;
                                string FAA = cbFAZ.Text;
                                string TAA = cbTAL.Text;
                                string MAA = cbGLE.Text;
                                // Running object count, vertex count and size estimate of the
                                // batch being filled.
                                double dzQTD = 0.00;
                                double dzVER = 0.00;
                                double dzTAM = 0.00;

                                // collections holds finished batches; idsCollections is the batch
                                // currently being filled.
                                List<ObjectIdCollection> collections = new List<ObjectIdCollection>();

                                ObjectIdCollection idsCollections = new ObjectIdCollection();

                                for (int i = 0; i < objectIds.Count; i++)
                                {
                                    ObjectId acObjId = objectIds[i];
                                    DBObject pTestObj = acTrans.GetObject(acObjId, OpenMode.ForWrite);

                                    Polyline PL = null;

                                    Entity pTestEnt = pTestObj as Entity;
                                    // TrE stays "ADA" for an open polyline, becomes "BEX" for a
                                    // closed one, and "FLG" for anything else, which under this
                                    // filter means points.
                                    string TrE = "ADA";
                                    // Each object counts as one toward the count limit; a point
                                    // also counts as one vertex.
                                    int qtdQTD = 1; //qtd para sub-divisão
                                    int qtdVER = 1; //qtd para sub-divisão

                                    // The exact runtime type name is compared, so only Polyline
                                    // itself takes this branch.
                                    if (pTestObj.GetType().ToString() == "Autodesk.AutoCAD.DatabaseServices.Polyline")
                                    {
                                        PL = pTestObj as Polyline;
                                        if (PL.Closed) { TrE = "BEX"; }
                                        qtdVER = PL.NumberOfVertices;
                                    }
                                    else
                                    {
                                        TrE = "FLG";
                                    }
                                    // isBreak is set when adding this object would push the
                                    // current batch over an enabled limit; the checks run in the
                                    // order count, vertices, size, and the size check only runs if
                                    // the first two did not break. Example: with dQTD 3 and three
                                    // objects already in the batch, 3 + 1 > 3 starts a new batch.
                                    bool isBreak = false;

                                    //identifica se o elemento iterado está dentro dos limites estabelecidos.
                                    if (bQTD && ((dzQTD + qtdQTD) > dQTD))
                                    {
                                        isBreak = true;
                                    }
                                    else if (bVER && ((dzVER + qtdVER) > dVER))
                                    {
                                        isBreak = true;
                                    }
                                    else if (bTAM)
                                    {
                                        // Estimates the batch size as if this object were added,
                                        // with both totals truncated to integers.
                                        dzTAM = Teltano.GeoAPI.Utils.ShapefileSize(Convert.ToInt32(Math.Truncate(dzQTD + qtdQTD)),
                                            Convert.ToInt32(Math.Truncate(dzVER + qtdVER)),
                                            Teltano.GeoAPI.GeometryType.Line);

                                        if ((dbTam + dzTAM) > dTAM)
                                        {
                                            isBreak = true;
                                        }
                                    }

                                    //CASO ALGUM DOS RESULTADOS SEJA TRUE, ZERA OS CONTADORES E ADD UMA NOVA COLEÇÃO.
                                    if (isBreak)
                                    {
                                        // The new batch starts with this object alone. Example: a
                                        // 5-vertex polyline that breaks leaves dzQTD 1 and dzVER
                                        // 5.
                                        dzQTD = qtdQTD;
                                        dzVER = qtdVER;
                                        dzTAM = Teltano.GeoAPI.Utils.ShapefileSize(Convert.ToInt32(Math.Truncate(dzQTD)), Convert.ToInt32(Math.Truncate(dzVER)), Teltano.GeoAPI.GeometryType.Line);

                                        // The batch is empty when the very first object already
                                        // exceeds a limit; that object still gets a batch of its
                                        // own.
                                        if (idsCollections.Count > 0)
                                        {
                                            collections.Add(idsCollections);
                                        }
                                        idsCollections = new ObjectIdCollection();
                                    }
                                    else
                                    {
                                        dzQTD = dzQTD + qtdQTD;
                                        dzVER = dzVER + qtdVER;
                                        dzTAM = Teltano.GeoAPI.Utils.ShapefileSize(Convert.ToInt32(Math.Truncate(dzQTD)), Convert.ToInt32(Math.Truncate(dzVER)), Teltano.GeoAPI.GeometryType.Line);
                                    }
                                    //ADD O ID DO OBJETO
                                    idsCollections.Add(acObjId);


                                    //ATUALIZA XDADOS NOVA CLASSIFICAÇÃO
                                    if (pTestEnt != null)
                                    {
                                        // AGKEXPORT is fully rewritten as five fields, for example
                                        // "C#F#T#M#BEX" for a closed polyline.
                                        AddRegAppTableRecord("AGKEXPORT");
                                        Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb0 = new ResultBuffer(
                                            new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKEXPORT"),
                                            new TypedValue((int)DxfCode.ExtendedDataAsciiString, CAA + "#" + FAA + "#" + TAA + "#" + MAA + "#" + TrE));

                                        pTestEnt.XData = rb0;
                                        rb0.Dispose();

                                        // AGKDATA gets a fixed string chosen by kind: closed
                                        // polyline, open polyline, or any other entity.
                                        if (PL != null)
                                        {
                                            if (PL.Closed)
                                            {
                                                AddRegAppTableRecord("AGKDATA");
                                                Autodesk.AutoCAD.DatabaseServices.ResultBuffer rbt = new ResultBuffer(
                                                    new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                                    new TypedValue((int)DxfCode.ExtendedDataAsciiString, "0#0#0#LIMITE EXTERNO"));
                                                PL.XData = rbt;
                                                rbt.Dispose();
                                            }
                                            else
                                            {
                                                AddRegAppTableRecord("AGKDATA");
                                                Autodesk.AutoCAD.DatabaseServices.ResultBuffer rbt = new ResultBuffer(
                                                    new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                                    new TypedValue((int)DxfCode.ExtendedDataAsciiString, "0#0#CURVA"));
                                                PL.XData = rbt;
                                                rbt.Dispose();
                                            }
                                        }
                                        else
                                        {
                                            AddRegAppTableRecord("AGKDATA");
                                            Autodesk.AutoCAD.DatabaseServices.ResultBuffer rbt = new ResultBuffer(
                                                new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKDATA"),
                                                new TypedValue((int)DxfCode.ExtendedDataAsciiString, "0#0#FLAG"));
                                            pTestEnt.XData = rbt;
                                            rbt.Dispose();
                                        }
                                    }

                                }

                                // Flushes the last batch, which the loop never adds by itself.
                                if (idsCollections.Count > 0)
                                {
                                    collections.Add(idsCollections);
                                }

                                int coll_count = 0;
                                // More batches than free groups throws OutOfRange; the catch below
                                // aborts the transaction, so the xdata written in the first loop
                                // is rolled back as well.
                                if (collections.Count > grupos.Count)
                                {
                                    throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.OutOfRange);
                                }
                                // Batch n gets the group index grupos[n] and colour cores[n], so
                                // groups are filled in list-view order.
                                foreach (ObjectIdCollection idColl in collections)
                                {
                                    foreach (ObjectId ObjId in idColl)
                                    {
                                        // Reopening an object already opened for write in the same
                                        // transaction returns that same object.
                                        Entity pTestEnt = acTrans.GetObject(ObjId, OpenMode.ForWrite) as Entity;
                                        if (pTestEnt != null)
                                        {
                                            AddRegAppTableRecord("AGKGROUP");
                                            Autodesk.AutoCAD.DatabaseServices.ResultBuffer rb11 = new ResultBuffer(
                                                new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKGROUP"),
                                                new TypedValue((int)DxfCode.ExtendedDataAsciiString, grupos[coll_count].ToString()));
                                            pTestEnt.XData = rb11;
                                            // Sets the entity's own colour, overriding its layer
                                            // colour.
                                            pTestEnt.Color = cores[coll_count];
                                            rb11.Dispose();
                                        }
                                    }
                                    coll_count += 1;
                                }
                                acTrans.Commit();
                            }
                            catch (Autodesk.AutoCAD.Runtime.Exception ex)
                            {
                                System.Windows.Forms.MessageBox.Show(ex.Message.ToString());
                                acTrans.Abort();
                            }
                        }
                    }
                    // The form is shown again and its classification list rebuilt after the
                    // transaction ends, whether it was committed or aborted.
                    Show();
                    monta_lv_classificacao();
                }
            }
            else
            {
                // Shown when no limit is enabled; the message asks the user to configure the
                // selection limits on the advanced options tab.
                System.Windows.Forms.MessageBox.Show("Você deve configurar os Limites de Seleção na aba Opções Avançadas para poder utilizar este comando.",
                  "Ligar Limites de Seleção", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
        }

    }
}
