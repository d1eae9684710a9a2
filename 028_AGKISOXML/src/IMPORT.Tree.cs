/*
 * Lazily fills a field node of the import tree when it first opens. The node's Tag carries an IDS;
 * a null OPERACOES marks a node not yet filled, and setting it marks the node done. Children come
 * from three catalog sources in order: logged operations of field TALHAO_ID, its boundary, then
 * its line and curve guidance groups.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using AGK_Translation_Loader;
using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using Field = AgGateway.ADAPT.ApplicationDataModel.Logistics.Field;

namespace AGK_ISOXML
{
    public partial class IMPORT
    {
        /// <summary>
        /// Fills a field node the first time it opens: its logged operations ("(type) name - product
        /// (date) - (N pts)"), its boundary and its guidance groups, replacing the placeholder child.
        /// The lists go into the node's IDS, where ExtraiDados looks the items up by their text.
        /// </summary>
        private void tree_BeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            IDS ids = e.Node.Tag as IDS;
            // Nodes without an IDS and nodes already filled are left as they are, so a second
            // expand adds no duplicates.
            if (ids == null || ids.OPERACOES != null)
            {
                return;
            }
            var catalog = ids.dataModel.Catalog;
            ids.OPERACOES = new List<OperacaoCampo>();
            ids.GUIDANCES = new List<Trajetorias>();
            e.Node.Nodes.Clear();

            foreach (LoggedData log in ids.dataModel.Documents.LoggedData.Where(x => x.FieldId == ids.TALHAO_ID))
            {
                foreach (OperationData op in log.OperationData)
                {
                    // Materialized once so the point count and the first timestamp come from the
                    // same list.
                    var records = op.GetSpatialRecords().ToList();
                    // Cast to int? makes FirstOrDefault give null, not 0, when there is no
                    // product, so no product with id 0 is matched and the name becomes "".
                    int? productId = op.ProductIds.Cast<int?>().FirstOrDefault();
                    string product = catalog.Products.FirstOrDefault(x => x.Id.ReferenceId == productId)?.Description ?? "";
                    // An operation with no points gets DateTime.MinValue as its date.
                    DateTime data = records.Count > 0 ? records[0].Timestamp : DateTime.MinValue;
                    var operacao = new OperacaoCampo(NomeAmigavel(op.OperationType.ToString()), log.Description ?? "", product, productId, data,
                        new List<LoggedData> { log }, new List<OperationData> { op }, records.Count);
                    ids.OPERACOES.Add(operacao);
                    // For example 1500 records gives "... - (1500 pts)" after the display name.
                    e.Node.Nodes.Add(operacao.NOME_TELA + " - (" + records.Count + " pts)");
                }
            }

            Field field = catalog.Fields.Find(x => x.Id.ReferenceId == ids.TALHAO_ID);
            // With no field, or no boundary under its ActiveBoundaryId, the first boundary whose
            // FieldId is this field is used.
            ids.LIMITES = catalog.FieldBoundaries.Find(x => x.Id.ReferenceId == field?.ActiveBoundaryId)
                ?? catalog.FieldBoundaries.Find(x => x.FieldId == ids.TALHAO_ID);
            // A null boundary or null spatial data makes the comparison false, so no boundary node
            // is added.
            if (ids.LIMITES?.SpatialData?.Polygons.Count > 0)
            {
                e.Node.Nodes.Add(NomeAmigavel("Boundary"));
            }

            foreach (int groupId in field?.GuidanceGroupIds ?? new List<int>())
            {
                GuidanceGroup group = catalog.GuidanceGroups.Find(x => x.Id.ReferenceId == groupId);
                // Ids that match no pattern are dropped; an unknown group gives null and is
                // skipped below.
                var patterns = group?.GuidancePatternIds.Select(id => catalog.GuidancePatterns.Find(x => x.Id.ReferenceId == id)).Where(x => x != null).ToList();
                if (patterns == null || patterns.Count == 0)
                {
                    continue;
                }
                // A group of several curves is an adaptive curve; a single pattern keeps its own type.
                string tipo = patterns.Count > 1 && patterns.All(x => x is AbCurve) ? "AdaptiveCurve" : patterns[0].GetType().Name;
                if (tipo != "AdaptiveCurve" && tipo != "AbCurve" && tipo != "AbLine")
                {
                    continue;
                }
                string nome = group.Description ?? patterns[0].Description ?? groupId.ToString();
                var trajetoria = new Trajetorias(NomeAmigavel(tipo), nome, patterns[0].Id.ReferenceId, group);
                // The first pattern's id goes to the constructor and the rest follow in group
                // order.
                trajetoria.GuidancePatternIds.AddRange(patterns.Skip(1).Select(x => x.Id.ReferenceId));
                ids.GUIDANCES.Add(trajetoria);
                e.Node.Nodes.Add(trajetoria.NOME_TELA);
            }
        }
    }
}
