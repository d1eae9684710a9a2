/*
 * Builds a field node's children on demand from the ADAPT data model held in the node's IDS tag.
 * The first expansion does the loading, and ids.OPERACOES doubles as the loaded marker. Children
 * are added in this order: operations, then the boundary, then guidance groups, then flag groups.
 * Display names go through NomeAmigavel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers;
using Field = AgGateway.ADAPT.ApplicationDataModel.Logistics.Field;

namespace JD_UI
{
    public partial class READADAPT
    {
        /// <summary>
        /// Fills a field node the first time it opens: its logged operations, boundary, guidance
        /// groups (AB line, AB curve, adaptive curve, pivot) and flag layers by name, replacing the
        /// placeholder child. The lists go into the node's IDS, where ExtraiDados looks the items
        /// up by their text.
        /// </summary>
        private void tree_BeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            IDS ids = e.Node.Tag as IDS;
            // Once OPERACOES is set, even to an empty list, later expansions return here, so
            // children are never added twice.
            if (ids == null || ids.OPERACOES != null)
            {
                return;
            }
            var catalog = ids.dataModel.Catalog;
            ids.OPERACOES = new List<OperacaoCampo>();
            ids.GUIDANCES = new List<Trajetorias>();
            ids.FLAGS = new List<Flags>();
            // This removes the placeholder child; otherwise it would stay listed among the real
            // children.
            e.Node.Nodes.Clear();

            foreach (LoggedData log in ids.dataModel.Documents.LoggedData.Where(x => x.FieldId == ids.TALHAO_ID))
            {
                foreach (OperationData op in log.OperationData)
                {
                    // The cast makes an operation without products give null instead of 0, so no
                    // product matches and the name falls back to "".
                    int? productId = op.ProductIds.Cast<int?>().FirstOrDefault();
                    string product = catalog.Products.FirstOrDefault(x => x.Id.ReferenceId == productId)?.Description ?? "";
                    // Only the first spatial record is read, just for its timestamp; with no
                    // records the date is DateTime.MinValue.
                    SpatialRecord first = op.GetSpatialRecords().FirstOrDefault();
                    var operacao = new OperacaoCampo(NomeAmigavel(op.OperationType.ToString()), log.Description ?? "", product, productId,
                        first?.Timestamp ?? DateTime.MinValue, new List<LoggedData> { log }, new List<OperationData> { op });
                    ids.OPERACOES.Add(operacao);
                    e.Node.Nodes.Add(operacao.NOME_TELA);
                }
            }

            Field field = catalog.Fields.Find(x => x.Id.ReferenceId == ids.TALHAO_ID);
            // The field's active boundary wins. When the field is missing or that id matches
            // nothing, any boundary tied to this field id is used.
            ids.LIMITES = catalog.FieldBoundaries.Find(x => x.Id.ReferenceId == field?.ActiveBoundaryId)
                ?? catalog.FieldBoundaries.Find(x => x.FieldId == ids.TALHAO_ID);
            // Null propagation makes the test false when the boundary or its spatial data is
            // missing, so no Boundary child is shown.
            if (ids.LIMITES?.SpatialData?.Polygons.Count > 0)
            {
                e.Node.Nodes.Add(NomeAmigavel("Boundary"));
            }

            foreach (int groupId in field?.GuidanceGroupIds ?? new List<int>())
            {
                GuidanceGroup group = catalog.GuidanceGroups.Find(x => x.Id.ReferenceId == groupId);
                var patterns = group?.GuidancePatternIds.Select(id => catalog.GuidancePatterns.Find(x => x.Id.ReferenceId == id)).Where(x => x != null).ToList();
                if (patterns == null || patterns.Count == 0)
                {
                    continue;
                }
                // A group of several curves is an adaptive curve; a single pattern keeps its own type.
                string tipo = patterns.Count > 1 && patterns.All(x => x is AbCurve) ? "AdaptiveCurve"
                    : patterns[0] is PivotGuidancePattern ? "CenterPivot" : patterns[0].GetType().Name;
                // The title falls back from the group description to the first pattern's
                // description, then to the group id as text.
                var trajetoria = new Trajetorias(NomeAmigavel(tipo), group.Description ?? patterns[0].Description ?? groupId.ToString(), group);
                ids.GUIDANCES.Add(trajetoria);
                e.Node.Nodes.Add(trajetoria.NOME_TELA);
            }

            // Only shape layers for this field count, grouped by description; unnamed layers share
            // one "FLAGS" entry, giving one child per distinct name.
            foreach (var layers in (ids.dataModel.ReferenceLayers ?? new List<ReferenceLayer>()).OfType<ShapeReferenceLayer>()
                .Where(x => x.FieldIds.Contains(ids.TALHAO_ID)).GroupBy(x => x.Description ?? "FLAGS"))
            {
                var flags = new Flags(layers.Key, layers.ToList());
                ids.FLAGS.Add(flags);
                e.Node.Nodes.Add(flags.NOME_TELA);
            }
        }
    }
}
