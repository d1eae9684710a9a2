/*
 * Reads the group and export XData of polylines and points in the active drawing to total each
 * classification group, and strips that data from the groups chosen in lvGrupos. Grupo reads an
 * entity's group index, and Agrupados selects every polyline or point carrying AGKGROUP.
 * atualiza_legenda_classificacao fills LIDX and LGRUPOS as parallel lists, where LIDX[k] is a
 * group index whose totals sit in LGRUPOS[k]. Remover_Classificacao clears the data of the chosen
 * groups, then calls monta_lv_classificacao to rebuild the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using App = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace MELROVAN
{
    public partial class CLASS
    {
        /// <summary>
        /// Totals of one classification group (one row of lvGrupos): its objects, their vertices and the
        /// client/farm/plot/glebe of its AGKEXPORT data.
        /// </summary>
        public class GRUPOS_CLA
        {
            public int ENTIDADES;
            /// <summary>
            /// Polylines add their vertex count, while any other entity adds one.
            /// </summary>
            public int VERTICES;
            /// <summary>
            /// These stay empty when the group's first entity has no AGKEXPORT data or too few '#'
            /// fields.
            /// </summary>
            public string CLIENTE = "";
            public string FAZENDA = "";
            public string TALHAO = "";
            public string GLEBA = "";
        }

        /// <summary>Group index of an entity's AGKGROUP data, or -1.</summary>
        static int Grupo(DBObject ent)
        {
            ResultBuffer rb = ent.GetXDataForApplication("AGKGROUP");
            // Only the first string entry is read, so a non-numeric one gives -1 without trying
            // later entries.
            if (rb != null)
                foreach (TypedValue tv in rb)
                    if (tv.TypeCode == (int)DxfCode.ExtendedDataAsciiString)
                    {
                        int g;
                        return int.TryParse(tv.Value.ToString(), out g) ? g : -1;
                    }
            return -1;
        }

        static SelectionSet Agrupados(Editor ed)
        {
            // The -4 markers group the two types, so the filter means (LWPOLYLINE or POINT) and
            // has AGKGROUP XData.
            TypedValue[] tv = new TypedValue[] {
                new TypedValue(-4, "<OR"), new TypedValue((int)DxfCode.Start, "LWPOLYLINE"), new TypedValue((int)DxfCode.Start, "POINT"), new TypedValue(-4, "OR>"),
                new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AGKGROUP") };
            PromptSelectionResult psr = ed.SelectAll(new SelectionFilter(tv));
            // Null means nothing matched, and callers then treat the drawing as having no groups.
            return psr.Status == PromptStatus.OK ? psr.Value : null;
        }

        /// <summary>
        /// Reads the groups of the drawing (AGKGROUP index = row of the palette) into LIDX/LGRUPOS, so the list shows
        /// each group's objects, vertices and client/farm/plot/glebe. Returns the palette, whose rows are the groups.
        /// </summary>
        public string[] atualiza_legenda_classificacao(string[] PALETA)
        {
            // Both lists are reset before the selection, so a drawing without groups leaves them
            // empty.
            LIDX = new List<int>();
            LGRUPOS = new List<GRUPOS_CLA>();
            Autodesk.AutoCAD.ApplicationServices.Document doc = App.DocumentManager.MdiActiveDocument;
            SelectionSet ss = Agrupados(doc.Editor);
            if (ss == null) return PALETA;
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in ss.GetObjectIds())
                {
                    Entity ent = (Entity)tr.GetObject(id, OpenMode.ForRead);
                    int g = Grupo(ent);
                    // Indices outside the palette have no row and are skipped. With 8 palette
                    // entries, only groups 0 to 7 are counted.
                    if (g < 0 || g >= PALETA.Length) continue;
                    // k is the position in order of first appearance, not the group index. LIDX
                    // and LGRUPOS grow together, which keeps them aligned.
                    int k = LIDX.IndexOf(g);
                    if (k < 0)
                    {
                        LIDX.Add(g);
                        GRUPOS_CLA grupo = new GRUPOS_CLA();
                        ResultBuffer rb = ent.GetXDataForApplication("AGKEXPORT");
                        if (rb != null)
                        {
                            // Only the first entity seen in a group supplies these fields. "A#B#C"
                            // gives client A, farm B, plot C and an empty glebe.
                            string[] cft = rb.AsArray().Where(t => t.TypeCode == (int)DxfCode.ExtendedDataAsciiString).Select(t => t.Value.ToString()).FirstOrDefault()?.Split('#') ?? new string[0];
                            if (cft.Length > 0) grupo.CLIENTE = cft[0];
                            if (cft.Length > 1) grupo.FAZENDA = cft[1];
                            if (cft.Length > 2) grupo.TALHAO = cft[2];
                            if (cft.Length > 3) grupo.GLEBA = cft[3];
                        }
                        LGRUPOS.Add(grupo);
                        k = LGRUPOS.Count - 1;
                    }
                    LGRUPOS[k].ENTIDADES++;
                    // A group with a closed 4-vertex polyline and one point ends with 2 entities
                    // and 5 vertices.
                    LGRUPOS[k].VERTICES += ent is Polyline ? ((Polyline)ent).NumberOfVertices : 1;
                }
                tr.Commit();
            }
            return PALETA;
        }

        /// <summary>
        /// Takes the objects of the selected groups out of the classification: their AGKGROUP, AGKEXPORT and AGKDATA
        /// data are removed and their colour goes back to ByLayer.
        /// </summary>
        public void Remover_Classificacao()
        {
            if (lvGrupos.SelectedItems.Count == 0)
            {
                MessageBox.Show(AGK_Translation_Loader.I18n.TXT("@CLASS_string28"), AGK_Translation_Loader.I18n.TXT("@CLASS_string29"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            List<int> idxs = new List<int>();
            // Row positions are compared directly with AGKGROUP values, so row i must stand for
            // group i.
            foreach (ListViewItem item in lvGrupos.SelectedItems) idxs.Add(item.Index);
            using (App.DocumentManager.MdiActiveDocument.LockDocument())
            {
                Autodesk.AutoCAD.ApplicationServices.Document doc = App.DocumentManager.MdiActiveDocument;
                SelectionSet ss = Agrupados(doc.Editor);
                if (ss != null)
                    using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
                    {
                        foreach (ObjectId id in ss.GetObjectIds())
                        {
                            // Each grouped entity is opened for write before the group check,
                            // including those left unchanged.
                            Entity ent = (Entity)tr.GetObject(id, OpenMode.ForWrite);
                            if (!idxs.Contains(Grupo(ent))) continue;
                            foreach (string app in new[] { "AGKGROUP", "AGKEXPORT", "AGKDATA" })
                                ent.XData = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, app));
                            // Colour index 256 is ByLayer, so the entity shows its layer colour
                            // again.
                            ent.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256);
                        }
                        tr.Commit();
                    }
            }
            // This runs even when no grouped entity was found, so the list is always rebuilt.
            monta_lv_classificacao();
        }
    }
}
