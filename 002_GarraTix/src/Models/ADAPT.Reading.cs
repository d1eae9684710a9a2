/*
 * Reads farm data cards through ADAPT plug-ins and turns one field's boundary, guidance lines,
 * flags or logged operations into a featureset. A caller first runs one of the folder tests to set
 * _tipoGS. It then calls CarregaPlugins, and then ImportStream once per model index; each field
 * found becomes an IDS that keeps its ApplicationDataModel. ListFieldContents fills that IDS, and
 * ExtraiDados matches a tree text against its lists to build the output. _dataModel, _catalog,
 * EPSG_OUT and the point counters are instance state that each call overwrites before use. Check
 * can change EPSG_OUT for every later conversion.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers;
using AgGateway.ADAPT.PluginManager;
using Teltano.GeoAPI;
using Shapes = AgGateway.ADAPT.ApplicationDataModel.Shapes;

namespace GarraTix.Models
{
    /// <summary>
    /// The reading half of the ADAPT importer: the display/ISOXML/PP plug-ins are loaded, a card is read into
    /// client|farm|field contents (IDS), and a field's boundary, guidance, flags and operations are listed and
    /// extracted as featuresets.
    /// </summary>
    partial class ADAPT
    {
        /// <summary>
        /// Apart from ISOXML and GS4_4600, CarregaPlugins asks the factory for a plug-in named
        /// exactly after the member, so renaming a member changes which plug-in is loaded.
        /// </summary>
        internal enum PluginFormat { GS3_2630, GS4_4600, GS2_2600, GS2_1800, GS2_CommandCenter, Precision_Planting, ISOXML }

        internal PluginFormat _tipoGS { get; set; } = PluginFormat.ISOXML;
        internal string selectedFolder { get; set; }
        /// <summary>
        /// One entry per field is appended on each ImportStream call, and nothing here clears the
        /// list, so it grows across cards and model indexes.
        /// </summary>
        internal List<IDS> _CardContents = new List<IDS>();
        internal List<string> lPerfis = new List<string>();
        internal static bool WORKSTATUS = true;
        /// <summary>
        /// Imported, invalid, total and ignored point counts; ExtraiDados sets all four to zero at
        /// the start of each extraction.
        /// </summary>
        internal int _qtPontosImportados, _qtPtsInvalidos, _qtPontosTotal, _qtPontosIgnorados;
        /// <summary>
        /// Output coordinate system code; Check may replace it with the code that CS_CHECK returns.
        /// </summary>
        internal int EPSG_OUT;
        internal string CLIENTE, FAZENDA, TALHAO;
        private ApplicationDataModel _dataModel;
        private Catalog _catalog;
        private IPlugin _plugin;
        private double _impWidth;
        private readonly CultureInfo _invariantCulture = CultureInfo.InvariantCulture;

        internal ADAPT(string folder, int epsg)
        {
            selectedFolder = folder;
            EPSG_OUT = epsg;
        }

        /// <summary>The plug-in folder follows the base path chosen by Utils.BasePathCheck.</summary>
        internal static void CheckAdaptPluginsPath()
        {
            // Must run after the base path is set, because CarregaPlugins passes this path to the
            // PluginFactory.
            _pathAdaptPlugins = System.IO.Path.Combine(GarraTix.Utils.basePath, @"DLLs\Plugins");
        }

        /// <summary>The display kind is read from the end of the folder name.</summary>
        internal bool IsJDFolder(string folder)
        {
            // Trailing separators are removed so that a folder given as "...\RCD\" still ends with
            // "RCD".
            folder = folder.TrimEnd('\\', '/');
            // Both "RCD" and "GS2_2600" select the GS2_2600 plug-in, and "JD-Data" selects
            // GS4_4600.
            var kinds = new Dictionary<string, PluginFormat> { { "GS3_2630", PluginFormat.GS3_2630 }, { "JD-Data", PluginFormat.GS4_4600 },
                { "RCD", PluginFormat.GS2_2600 }, { "GS2_2600", PluginFormat.GS2_2600 }, { "GS2_1800", PluginFormat.GS2_1800 }, { "Command_Center", PluginFormat.GS2_CommandCenter } };
            foreach (var k in kinds)
                if (folder.EndsWith(k.Key, StringComparison.OrdinalIgnoreCase)) { _tipoGS = k.Value; return true; }
            // With no matching suffix, _tipoGS keeps its earlier value.
            return false;
        }

        internal bool IsISOFolder(string folder)
        {
            // The kind is set before the test, so ISOXML stays selected even when the test fails.
            _tipoGS = PluginFormat.ISOXML;
            // Searches every subfolder recursively and compares the file name TASKDATA.XML without
            // regard to case.
            return Directory.Exists(folder) && Directory.GetFiles(folder, "*.*", SearchOption.AllDirectories)
                .Any(f => string.Equals(System.IO.Path.GetFileName(f), "TASKDATA.XML", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>A CNH card folder: a *.cn1 folder or one that holds one.</summary>
        internal bool IsCN1Folder(string folder)
        {
            _tipoGS = PluginFormat.ISOXML;
            // Accepts a folder whose own name ends in .cn1, or one with a direct child folder
            // named *.cn1; deeper levels are not searched.
            return folder.TrimEnd('\\', '/').EndsWith(".cn1", StringComparison.OrdinalIgnoreCase) || (Directory.Exists(folder) && Directory.GetDirectories(folder, "*.cn1").Length > 0);
        }

        internal void CarregaPlugins()
        {
            // ISOXML maps to "ISOv4Plugin" and GS4_4600 to "GS4_4600Plugin"; for
            // Precision_Planting the computed name is not used, because that plug-in is built
            // directly.
            string name = _tipoGS == PluginFormat.ISOXML ? "ISOv4Plugin" : _tipoGS == PluginFormat.GS4_4600 ? "GS4_4600Plugin" : _tipoGS.ToString();
            _plugin = _tipoGS == PluginFormat.Precision_Planting ? new PrecisionPlanting.ADAPT._2020.Plugin()
                : new PluginFactory(_pathAdaptPlugins).GetPlugin(name);
            // Initialize runs before any Import, so this method must be called before
            // ImportStream.
            _plugin.Initialize("<PLUGIN_ACTIVATION_KEY>");
        }

        /// <summary>The plug-ins of the display kinds take the folder above the card folder.</summary>
        private string CardPath()
        {
            string folder = selectedFolder.TrimEnd('\\', '/');
            // For example, with a GS2_2600 card at "D:\card\RCD\" the plug-in receives "D:\card",
            // while ISOXML and Precision Planting folders are passed as they are.
            if (_tipoGS == PluginFormat.ISOXML || _tipoGS == PluginFormat.Precision_Planting) return folder;
            return Directory.GetParent(folder).FullName;
        }

        /// <summary>The operator profiles of the card: one subfolder each, in the order the plug-in reads them.</summary>
        internal void LePerfis()
        {
            lPerfis = Directory.GetDirectories(selectedFolder).Select(d => new DirectoryInfo(d).Name).ToList();
        }

        /// <summary>Reads model number posDoc of the card and adds its fields to _CardContents.</summary>
        internal void ImportStream(int posDoc)
        {
            string path = CardPath();
            // An unsupported card returns without adding anything and without an error.
            if (!_plugin.IsDataCardSupported(path)) return;
            // Each call imports the whole card again and keeps only model posDoc; ElementAt throws
            // when posDoc is past the last model.
            _dataModel = _plugin.Import(path).ElementAt(posDoc);
            if (_dataModel == null) return;
            _catalog = _dataModel.Catalog;
            // Ids of catalog fields are joined with field ids found only in logged data and then
            // deduplicated, so a logged field missing from the catalog still gets an entry, with a
            // null field name.
            var fieldIds = _catalog.Fields.Select(f => f.Id.ReferenceId)
                .Concat(_dataModel.Documents.LoggedData.Where(l => l.FieldId != null).Select(l => l.FieldId.Value)).Distinct();
            foreach (int id in fieldIds)
            {
                var field = _catalog.Fields.FirstOrDefault(f => f.Id.ReferenceId == id);
                var log = _dataModel.Documents.LoggedData.FirstOrDefault(l => l.FieldId == id);
                // The farm comes from the field, else from the first log of that field, else 0;
                // for example, no catalog field and a log with FarmId 5 give farmId 5.
                int farmId = field?.FarmId ?? log?.FarmId ?? 0;
                var farm = _catalog.Farms.FirstOrDefault(f => f.Id.ReferenceId == farmId);
                // The grower is taken from the field, then the farm, then the log, and is 0 when
                // none of them gives one.
                int growerId = field?.GrowerId ?? farm?.GrowerId ?? log?.GrowerId ?? 0;
                var grower = _catalog.Growers.FirstOrDefault(g => g.Id.ReferenceId == growerId);
                // Each IDS keeps its own data model, so later calls can restore _dataModel even
                // after another card has been imported.
                _CardContents.Add(new IDS(grower?.Name, growerId, farm?.Description, farmId, field?.Description, id) { dataModel = _dataModel });
            }
        }

        /// <summary>Fills the boundary, guidance, flags and operations of one field.</summary>
        internal void ListFieldContents(IDS ids)
        {
            // Restores the shared model from the IDS, since _dataModel may still hold the model of
            // the last import.
            _dataModel = ids.dataModel;
            _catalog = _dataModel.Catalog;
            var field = _catalog.Fields.FirstOrDefault(f => f.Id.ReferenceId == ids.TALHAO_ID);
            // The field's active boundary is preferred; when there is no field or no active
            // boundary match, the first boundary that names this field is used.
            ids.LIMITES = _catalog.FieldBoundaries.FirstOrDefault(b => b.Id.ReferenceId == field?.ActiveBoundaryId)
                ?? _catalog.FieldBoundaries.FirstOrDefault(b => b.FieldId == ids.TALHAO_ID);

            ids.GUIDANCES = new List<Trajetorias>();
            // Without a catalog field no guidance group matches, so GUIDANCES ends up null.
            foreach (var group in _catalog.GuidanceGroups.Where(g => field != null && field.GuidanceGroupIds.Contains(g.Id.ReferenceId)))
                foreach (var pattern in _catalog.GuidancePatterns.Where(p => group.GuidancePatternIds.Contains(p.Id.ReferenceId)))
                    ids.GUIDANCES.Add(new Trajetorias(PatternType(pattern), pattern.Description ?? group.Description, pattern.Id.ReferenceId, group));
            // Empty lists are set to null; ExtraiDados treats all four being null as meaning the
            // field has not been listed yet.
            if (ids.GUIDANCES.Count == 0) ids.GUIDANCES = null;

            // Shape layers linked to this field are grouped by description, with a null
            // description counted as "", and each group becomes one Flags entry.
            ids.FLAGS = _dataModel.ReferenceLayers.OfType<ShapeReferenceLayer>().Where(l => l.FieldIds.Contains(ids.TALHAO_ID))
                .GroupBy(l => l.Description ?? "").Select(g => new Flags(g.Key, g.ToList())).ToList();
            if (ids.FLAGS.Count == 0) ids.FLAGS = null;

            ids.OPERACOES = new List<OperacaoCampo>();
            foreach (var log in _dataModel.Documents.LoggedData.Where(l => l.FieldId == ids.TALHAO_ID))
                foreach (var op in log.OperationData)
                {
                    var products = op.ProductIds.Select(p => _catalog.Products.FirstOrDefault(x => x.Id.ReferenceId == p)).Where(p => p != null).ToList();
                    var records = op.GetSpatialRecords().ToList();
                    // The date is the timestamp of the first spatial record, or DateTime.MinValue
                    // when the operation has none.
                    DateTime date = records.Count > 0 ? records[0].Timestamp : DateTime.MinValue;
                    // Named as ExtraiDadosOperacaoISOXML names the points' product: the description, else the crop of a variety.
                    string product = products.Select(p => p.Description ?? (p is AgGateway.ADAPT.ApplicationDataModel.Products.CropVarietyProduct v
                        ? _catalog.Crops.FirstOrDefault(c => c.Id.ReferenceId == v.CropId)?.Name : null)).FirstOrDefault(n => n != null) ?? "";
                    // The record count stored here is what ExtraiDados later reports as
                    // _qtPontosTotal.
                    ids.OPERACOES.Add(new OperacaoCampo(NomeAmigavel(op.OperationType.ToString()), log.Description ?? "", product,
                        op.ProductIds.Select(p => (int?)p).ToList(), date, new List<LoggedData> { log }, new List<OperationData> { op }, records.Count));
                }
            if (ids.OPERACOES.Count == 0) ids.OPERACOES = null;
        }

        /// <summary>
        /// The concrete pattern classes are tested first; any other pattern is named by its
        /// GuidancePatternType value.
        /// </summary>
        private static string PatternType(GuidancePattern p) =>
            p is AbLine ? "AbLine" : p is AbCurve ? "AbCurve" : p is PivotGuidancePattern ? "CenterPivot" : p.GuidancePatternType.ToString();

        /// <summary>Extracts the item of a field named by its tree text.</summary>
        internal (bool, Featureset) ExtraiDados(IDS ids, string item)
        {
            _dataModel = ids.dataModel;
            _catalog = _dataModel.Catalog;
            CLIENTE = ids.CLIENTE_NOME;
            FAZENDA = ids.FAZENDA_NOME;
            TALHAO = ids.TALHAO_NOME;
            _qtPontosImportados = _qtPtsInvalidos = _qtPontosTotal = _qtPontosIgnorados = 0;
            // Fields that were never listed are listed now; a field that really has no contents is
            // listed again on every call.
            if (ids.LIMITES == null && ids.GUIDANCES == null && ids.FLAGS == null && ids.OPERACOES == null)
                ListFieldContents(ids);

            // Matching goes in order: boundary, then guidance, then flags, then operations, and
            // the first prefix that matches wins.
            if (ids.LIMITES != null && item.StartsWith(NomeAmigavel("Boundary")))
            {
                // Only the first point of the first polygon is checked; if it fails, an empty
                // polygon featureset is returned.
                if (!Check(ids.LIMITES.SpatialData.Polygons.FirstOrDefault()?.ExteriorRing.Points.FirstOrDefault())) return (false, new Featureset(Teltano.GeoAPI.GeometryType.Polygon));
                // Only exterior rings are taken, one line per polygon, so interior rings are not
                // included.
                var rings = ids.LIMITES.SpatialData.Polygons.Select(p => new LINHAS(p.ExteriorRing.Points, "BEX", ids.LIMITES.Description ?? TALHAO)).ToList();
                _qtPontosImportados = _qtPontosTotal = rings.Sum(r => r.PONTOS.Count);
                return (rings.Count > 0, ToFeatureset(rings, CLIENTE, FAZENDA, TALHAO, null, Teltano.GeoAPI.GeometryType.Polygon, null, EPSG_OUT));
            }
            // A guidance item is matched by the text "(TIPO) NOME", with the type in parentheses.
            var guidance = ids.GUIDANCES?.FirstOrDefault(g => item.StartsWith($"({g.TIPO}) {g.NOME}"));
            if (guidance != null)
            {
                var lines = new List<LINHAS>();
                foreach (var pattern in _catalog.GuidancePatterns.Where(p => guidance.GuidancePatternIds.Contains(p.Id.ReferenceId)))
                {
                    // The first point of each pattern is checked before it is added: point A of an
                    // AB line, the first point of a curve's first shape, or a pivot's centre.
                    if (!Check(pattern is AbLine a ? a.A : pattern is AbCurve c ? c.Shape.FirstOrDefault()?.Points.FirstOrDefault() : (pattern as PivotGuidancePattern)?.Center))
                        return (false, new Featureset(Teltano.GeoAPI.GeometryType.Line));
                    if (pattern is AbLine ab) lines.Add(new LINHAS(new List<Shapes.Point> { ab.A, ab.B }, "LAB", guidance.NOME));
                    else if (pattern is AbCurve cu) lines.AddRange(cu.Shape.Select(s => new LINHAS(s.Points, "CAB", guidance.NOME)));
                    else if (pattern is PivotGuidancePattern pv)
                        return (true, ToFeatureset(new List<LINHAS> { new LINHAS(new List<Shapes.Point> { pv.Center }, "FLG", guidance.NOME) }, CLIENTE, FAZENDA, TALHAO, null, Teltano.GeoAPI.GeometryType.Point, null, EPSG_OUT));
                }
                _qtPontosImportados = _qtPontosTotal = lines.Sum(l => l.PONTOS.Count);
                return (lines.Count > 0, ToFeatureset(lines, CLIENTE, FAZENDA, TALHAO, null, Teltano.GeoAPI.GeometryType.Line, null, EPSG_OUT));
            }
            var flags = ids.FLAGS?.FirstOrDefault(f => item.StartsWith(f.NOME_TELA));
            if (flags != null)
            {
                var points = flags.FLAGS.SelectMany(l => l.ShapeLookups).Select(s => s.Shape).OfType<Shapes.Point>()
                    .Select(p => new LINHAS(new List<Shapes.Point> { p }, "FLG", flags.NOME)).ToList();
                _qtPontosImportados = _qtPontosTotal = points.Count;
                // Only the first flag is checked, and this decides the coordinate system for all
                // the flags.
                if (points.Count > 0 && !Check(points[0].PONTOS[0])) return (false, new Featureset(Teltano.GeoAPI.GeometryType.Point));
                return (points.Count > 0, ToFeatureset(points, CLIENTE, FAZENDA, TALHAO, null, Teltano.GeoAPI.GeometryType.Point, null, EPSG_OUT));
            }
            var operacao = ids.OPERACOES?.FirstOrDefault(o => item.StartsWith(o.NOME_TELA));
            if (operacao != null)
            {
                // The expected total comes from the count stored when the field was listed, before
                // the operation is extracted.
                _qtPontosTotal = operacao.PONTOS;
                return ExtraiDadosOperacaoISOXML(operacao);
            }
            // An item text that matches nothing gives a failure with an empty point featureset.
            return (false, new Featureset(Teltano.GeoAPI.GeometryType.Point));
        }
    }

    partial class ADAPT
    {
        /// <summary>As for logged operations: the first position approves the coordinate system and may pick EPSG_OUT.</summary>
        private bool Check(Shapes.Point p)
        {
            if (p == null) return false;
            // Latitude (Y) is passed before longitude (X); Item1 is the approval and Item2 the
            // code kept for later conversions.
            var pair = IMPORT.CS_CHECK(p.Y, p.X, EPSG_OUT);
            EPSG_OUT = pair.Item2;
            return pair.Item1;
        }
    }

    /// <summary>ADAPT points (longitude X, latitude Y) as Teltano points in another coordinate system.</summary>
    internal static class AdaptPointExtension
    {
        /// <summary>
        /// X, Y and Z are carried into a Teltano point, which is then reprojected from epsgIn to
        /// epsgOut.
        /// </summary>
        internal static Teltano.FieldData.Point ToTcgPoint(this Shapes.Point p, int epsgIn, int epsgOut) =>
            CS_Convertion.Reproject(new Teltano.FieldData.Point(p.X, p.Y, p.Z), epsgIn, epsgOut);

        internal static List<Teltano.FieldData.Point> ToTcgPoint(this List<Shapes.Point> points, int epsgIn, int epsgOut) =>
            points.Select(p => p.ToTcgPoint(epsgIn, epsgOut)).ToList();
    }
}
