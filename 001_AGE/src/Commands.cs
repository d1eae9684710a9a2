using System;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;

namespace AGE
{
    /// <summary>
    /// The host's start of each AgEngine dialog: the command shows it and keeps its answer in AGENGINE (printed).
    /// </summary>
    public class Commands
    {
        static Editor ED => Application.DocumentManager.MdiActiveDocument.Editor;

        [CommandMethod("AGEFURROWS")]
        public static void Furrows()
        {
            AGENGINE._furrowsRet = new FURROWS_RET();
            Application.ShowModalDialog(new FURROWS());
            var r = AGENGINE._furrowsRet;
            ED.WriteMessage("\nFURROWS RETURN={0} FurrowsSpc={1} CropQtdLin={2} CropSpc={3} CropIncluded={4} MinVertSpc={5} Round={6} HeadLandsQtdLin={7}\n",
                r.RETURN, r.FurrowsSpc, r.CropQtdLin, r.CropSpc, r.CropIncluded, r.MinVertSpc, r.Round, r.HeadLandsQtdLin);
        }

        [CommandMethod("AGEGRID")]
        public static void Grid()
        {
            AGENGINE._gridRet = new GRID_RET();
            Application.ShowModalDialog(new GRID());
            var r = AGENGINE._gridRet;
            ED.WriteMessage("\nGRID RETURN={0} D={1} A={2} OQDES={3}\n", r.RETURN, r.D, r.A, r.OQDES);
        }

        [CommandMethod("AGEMAPGRID")]
        public static void MapGrid()
        {
            AGENGINE._mapgridRet = new MAPGRID_RET();
            Application.ShowModalDialog(new MAPGRID());
            var r = AGENGINE._mapgridRet;
            ED.WriteMessage("\nMAPGRID RETURN={0} DX={1} DY={2} HT={3}\n", r.RETURN, r.DX, r.DY, r.HT);
        }

        /// <summary>
        /// Legend of the drawing's classification: one class per object type (last field of the AGKEXPORT xdata
        /// CLIENT#FARM#PLOT#GLEBE#TYPE) of the points and polylines, with counts, vertices and the colour of its first object.
        /// </summary>
        [CommandMethod("AGELEGENDA")]
        public static void Legenda()
        {
            Database db = Application.DocumentManager.MdiActiveDocument.Database;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                var filter = new SelectionFilter(new[] { new TypedValue(-4, "<OR"), new TypedValue(0, "LWPOLYLINE"), new TypedValue(0, "POINT"), new TypedValue(-4, "OR>"), new TypedValue(1001, "AGKEXPORT") });
                PromptSelectionResult psr = ED.SelectAll(filter);
                var items = psr.Status == PromptStatus.OK ? psr.Value.GetObjectIds().Select(id => (Entity)tr.GetObject(id, OpenMode.ForRead)).ToList() : new System.Collections.Generic.List<Entity>();
                AGENGINE.FAIXAS_TEMATICAS.THEMEDATA = items.GroupBy(e => ((string)e.GetXDataForApplication("AGKEXPORT").AsArray()[1].Value).Split('#').Last())
                    .Select(g => new THEME_ITEM
                    {
                        Label = g.Key,
                        Items = g.Count(),
                        Vertices = g.Sum(e => e is Polyline p ? p.NumberOfVertices : 1),
                        COR = System.Drawing.Color.FromArgb(Autodesk.AutoCAD.Colors.EntityColor.LookUpRgb((byte)Math.Max(0, Math.Min(255, g.First().ColorIndex))))
                    }).ToList();
                tr.Commit();
            }
            AGENGINE._legendaRet = new LEGENDA_RET();
            Application.ShowModalDialog(new LEGENDA());
            ED.WriteMessage("\nLEGENDA RETURN={0} classes={1}\n", AGENGINE._legendaRet.RETURN, AGENGINE.FAIXAS_TEMATICAS.THEMEDATA.Count);
        }

        [CommandMethod("AGECOPYCLIP")]
        public static void CopyClip()
        {
            // a passing notice ("MensagemTemp"): nothing on the form closes it, so it is shown for a moment and closed
            using (var notice = new COPYCLIP()) { notice.Show(); System.Windows.Forms.Application.DoEvents(); System.Threading.Thread.Sleep(1500); }
        }
    }
}
