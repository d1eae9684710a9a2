/*
 * Holds small carrier types and helpers for turning ADAPT application data into Teltano.GeoAPI
 * featuresets inside the partial ADAPT class. IDS groups the client, farm and field identifiers
 * with lists of OperacaoCampo, Trajetorias and Flags entries, whose constructors build the display
 * strings. ProcessImplementSections walks an operation's device element depths to gather the uses
 * and one implement width, and GetMetersBySection maps those uses to their working data. The two
 * ToFeatureset overloads turn LINHAS geometry or SpatialValue points into features reprojected
 * from EPSG:4326. Each feature gets the CLIENT/FARM/FIELD set from AddDefaultAtts, and
 * NomeAmigavel maps ADAPT names to translated labels.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Teltano.GeoAPI;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.ApplicationDataModel.Common;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using AgGateway.ADAPT.ApplicationDataModel.Logistics;
using AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers;
using AgGateway.ADAPT.ApplicationDataModel.Representations;
using AgGateway.ADAPT.ApplicationDataModel.Shapes;
using Teltano.Utils;
using Teltano.FieldData;
using AgGateway.ADAPT.PluginManager;

using AttributeGeoAPI = Teltano.GeoAPI.Attribute;
using AttributeAGE = AgGateway.ADAPT.ApplicationDataModel.Representations.Attribute;
using Teltano.Shapefile;
using AgGateway.ADAPT.ApplicationDataModel.Equipment;
using AgGateway.ADAPT.Representation.UnitSystem.ExtensionMethods;
using FieldBoundaryPlugin = AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.FieldBoundary;
using System.Linq.Expressions;
using System.IO;
using GarraTix;
using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;

namespace GarraTix.Models
{
    partial class ADAPT
    {
        /// <summary>
        /// Resolved once, when the type is initialized, as the DLLs\Plugins subfolder of
        /// GarraTix.Utils.basePath.
        /// </summary>
        internal static string _pathAdaptPlugins =
            System.IO.Path.Combine(GarraTix.Utils.basePath, @"DLLs\Plugins");


        #region Structs e Variaveis

        internal static int _percent = 100;
        internal static double _fator = 0.0;
        internal static bool ckbAtts = true;

        /// <summary>
        /// One geometry for ToFeatureset, which reads PONTOS, PRODUTO and NOME. With the
        /// two-argument constructor NOME stays null, so AddDefaultAtts adds no NAME attribute for
        /// it.
        /// </summary>
        private class LINHAS
        {
            /// <summary>
            /// ToFeatureset always reprojects these points from EPSG:4326, so they must be WGS84
            /// longitude/latitude.
            /// </summary>
            public List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> PONTOS;
            public string PRODUTO;
            public string NOME;



            public LINHAS(List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> pts, string prod)
            {
                PONTOS = pts;
                PRODUTO = prod;
            }


            public LINHAS(List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> pts, string prod, string nome)
            {
                PONTOS = pts;
                PRODUTO = prod;
                NOME = nome;
            }
        }

        /// <summary>
        /// The constructor fills only the identifier fields. dataModel, OPERACOES, LIMITES,
        /// GUIDANCES and FLAGS stay null until they are assigned, so readers must check them first.
        /// </summary>
        internal class IDS
        {
            public ApplicationDataModel dataModel;
            public int CLIENTE_ID;
            public string CLIENTE_NOME;
            public int FAZENDA_ID;
            public string FAZENDA_NOME;
            public int TALHAO_ID;
            public string TALHAO_NOME;
            public List<OperacaoCampo> OPERACOES;
            public FieldBoundaryPlugin LIMITES;
            public List<Trajetorias> GUIDANCES;
            public List<Flags> FLAGS;
            public IDS(string client_name, int client_id, string farm_name, int farm_id, string field_name,
                int field_id)
            {
                CLIENTE_NOME = client_name;
                CLIENTE_ID = client_id;
                FAZENDA_NOME = farm_name;
                FAZENDA_ID = farm_id;
                TALHAO_NOME = field_name;
                TALHAO_ID = field_id;
            }
        }

        /// <summary>
        /// One listed operation. NOME_TELA is fixed at construction from the type, name, product
        /// and date, so later edits to those fields do not change it.
        /// </summary>
        internal class OperacaoCampo
        {
            public string OPERACAO;
            public string NOME_OPERACAO;
            public string PRODUTO;
            public List<Nullable<int>> PRODUTO_ID;
            public string NOME_TELA;
            public List<LoggedData> LOGS;
            public List<OperationData> LOPDATAS;
            public DateTime DATA;
            public int PONTOS;

            public OperacaoCampo(string op_tipo, string op_name, string product, List<Nullable<int>> product_id,
                DateTime data, List<LoggedData> logs, List<OperationData> opdatas, int pontos)
            {
                OPERACAO = op_tipo;
                NOME_OPERACAO = op_name;
                PRODUTO = product;
                PRODUTO_ID = product_id;
                // The placeholder "TaskName" or an empty name is replaced by the operation type,
                // in both the label and NOME_OPERACAO. For example type "Harvesting" and product
                // "Soy" give "(Harvesting) Soy (<date>)".
                if (op_name == "TaskName" || op_name == "")
                {
                    // The date is rendered with DateTime.ToString(), so its format follows the
                    // current culture.
                    NOME_TELA = "(" + op_tipo + ") " + product + " (" + data.ToString() + ")";
                    NOME_OPERACAO = op_tipo;
                }
                else if (!String.IsNullOrEmpty(product))
                {
                    NOME_TELA = "(" + op_tipo + ") " + op_name + " - " + product + " (" + data.ToString() + ")";
                }
                else
                {
                    NOME_TELA = "(" + op_tipo + ") " + op_name + " (" + data.ToString() + ")";
                }
                DATA = data;
                LOGS = logs;
                LOPDATAS = opdatas;
                PONTOS = pontos;
            }
        }

        internal class Trajetorias
        {
            public string TIPO;
            public string NOME;
            public string NOME_TELA;
            public List<int> GuidancePatternIds;
            public GuidanceGroup GRUPO;

            public Trajetorias(string type, string name, int GuidancePatternId, GuidanceGroup group)
            {
                TIPO = type;
                NOME = name;
                NOME_TELA = "(" + type + ") " + name;
                // The list starts with exactly the one pattern id given to the constructor.
                GuidancePatternIds = new List<int> { GuidancePatternId };
                GRUPO = group;
            }
        }

        internal class Flags
        {
            public string NOME;
            public string NOME_TELA;
            public List<ShapeReferenceLayer> FLAGS;

            public Flags(string name, List<ShapeReferenceLayer> flags)
            {
                var tmp = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Flags");
                if (tmp == "")
                    tmp = "FLAGS"; // translation not found in current catalog
                NOME = name;
                // NomeAmigavel returns names it does not recognise unchanged, so the label shows
                // the raw name in that case.
                NOME_TELA = "(" + tmp + ") " + ADAPT.NomeAmigavel(name);
                FLAGS = flags;
            }
        }

        #endregion

        /// <summary>
        /// Collects every DeviceElementUse from depth 0 through MaxDepth inclusive, in depth order.
        /// It also reports in meters the width of the first use that carries a width value. That
        /// width is multiplied by the count of uses at the same depth. impWidth stays 0 when no
        /// configuration along the way supplies a width.
        /// </summary>
        private List<DeviceElementUse> ProcessImplementSections(OperationData operationData, Catalog catalog,
            out double impWidth)
        {
            // Once set, the flag freezes impWidth, so deeper levels and later uses at the same
            // level never override it.
            bool fWidth = false; //Para pegar a largura apenas da Section na primeira Hierarquia encontrada
            impWidth = 0;
            // Target unit for the width conversion. A Length unit coded "m" makes ConvertToUnit
            // return meters.
            UnitOfMeasure uomWidth = new UnitOfMeasure()
            {
                Code = "m",
                Dimension = UnitOfMeasureDimensionEnum.Length,
                IsReferenceForDimension = false,
                Offset = 0,
                Scale = 0,
            };
            List<DeviceElementUse> sections = new List<DeviceElementUse>();
            // i is read once as MaxDepth, and x counts up to it, so a MaxDepth of 2 visits depths
            // 0, 1 and 2.
            for (int i = operationData.MaxDepth, x = 0; x <= i; x++)
            {
                var section = operationData.GetDeviceElementUses(x);
                // Uses at one depth are taken as equal sections, so one width times this count
                // gives the total. For example, 12 sections of 3 m at depth 2 give 36 m.
                var howManySections = section.Count();
                sections.AddRange(section);
                foreach (var deviceElementUsesBySection in section)
                {
                    NumericRepresentationValue width = new NumericRepresentationValue();
                    // Single throws unless exactly one catalog configuration has the use's
                    // DeviceConfigurationId, so missing or duplicated ids abort the whole call.
                    var cfg = catalog.DeviceElementConfigurations
                        .Single(config =>
                            config.Id.ReferenceId == deviceElementUsesBySection.DeviceConfigurationId);
                    if (cfg is ImplementConfiguration)
                    {
                        width = (cfg as ImplementConfiguration).PhysicalWidth;
                    }
                    else if (cfg is SectionConfiguration)
                    {
                        width = (cfg as SectionConfiguration).SectionWidth;
                    }
                    if (!fWidth && width?.Value != null)
                    {
                        // ImplementConfiguration contributes PhysicalWidth and
                        // SectionConfiguration contributes SectionWidth. Both are scaled by
                        // howManySections, even though an implement width may already cover the
                        // whole machine.
                        impWidth = width.Value.ConvertToUnit(uomWidth.ToInternalUom()) * howManySections;
                        // A width first found at depth 3 is doubled. For example, 12 sections of
                        // 0.5 m give 6 m, then 12 m.
                        if (x == 3)
                        {
                            impWidth *= 2;
                        }
                        fWidth = true;
                    }
                }
            }
            return sections;
        }

        /// <summary>
        /// Pairs each use with its working data, materialized with ToList. ToDictionary throws
        /// ArgumentException if the same DeviceElementUse appears twice in the list.
        /// </summary>
        private Dictionary<DeviceElementUse, List<WorkingData>> GetMetersBySection(
            List<DeviceElementUse> sections)
        {
            return
                sections.ToDictionary(
                    section => section,
                    section => section.GetWorkingDatas().ToList());
        }

        /// <summary>
        /// Normalizes a rate unit written with '1' as the divider. The text before the first '1' is
        /// the product unit. The text after it, minus its last character, is the area part.
        /// Anything after a second '1' is ignored.
        /// </summary>
        private void ConverteUnidade(double valor, string unidade, out double valorCalculado,
            out string unidadeCalculada)
        {
            valorCalculado = valor;
            unidadeCalculada = unidade;
            string prod = String.Empty;
            string ger = String.Empty;
            // A null unit throws here. A unit without '1' leaves prod empty, no case below
            // matches, and the inputs come back unchanged.
            var splSUnit = unidadeCalculada.Split('1');
            if (splSUnit.Length >= 2)//Processa 8 caracteres p.exs: mg/m1^2, mg/1/m1^2 onde apenas p primeiro 1 é divisor
            {
                prod = splSUnit[0];
                // This drops the last character of the second piece. A unit ending in '1' gives an
                // empty piece, and Substring then throws ArgumentOutOfRangeException.
                ger = splSUnit[1].Substring(0, splSUnit[1].Length - 1);
                unidadeCalculada = prod + "/" + ger;
            }
            // Only mg, g, ml, mm and cm are scaled, to kg, kg, L, m and m. Tracing "g1m2" with
            // 2500 gives prod "g" and ger "m", then a value of 2.5 and a unit of "kg/m".
            switch (prod)
            {
                case "mg":
                    valorCalculado = valor / 1000000f;
                    prod = "kg";
                    unidadeCalculada = prod + "/" + ger;
                    break;
                case "g":
                    valorCalculado = valor / 1000f;
                    prod = "kg";
                    unidadeCalculada = prod + "/" + ger;
                    break;
                case "ml":
                    valorCalculado = valor / 1000;
                    prod = "L";
                    unidadeCalculada = prod + "/" + ger;
                    break;
                case "mm":
                    valorCalculado = valor / 1000f;
                    prod = "m";
                    unidadeCalculada = prod + "/" + ger;
                    break;
                case "cm":
                    valorCalculado = valor / 100f;
                    prod = "m";
                    unidadeCalculada = prod + "/" + ger;
                    break;
            }
        }

        /// <summary>
        /// Builds one feature per LINHAS of the requested geometry type, each reprojected from 4326
        /// to EPSG_OUT. A geometry type outside the four cases returns an empty featureset that
        /// still has EPSG set.
        /// </summary>
        private Featureset ToFeatureset(List<LINHAS> LLinhas, string CLIENTE, string FAZENDA,
            string TALHAO, string OPERACAO, Teltano.GeoAPI.GeometryType TIPO, DateTime? DATA, int EPSG_OUT = 4326)
        {
            Featureset features = new Featureset(TIPO);
            features.EPSG = EPSG_OUT;

            switch (TIPO)
            {
                case Teltano.GeoAPI.GeometryType.Point:
                    foreach (LINHAS l in LLinhas)
                    {
                        // The flag id uses group "00" and product "FLG", with the line's name as
                        // the distinguishing part.
                        var flgId = Database.CreateAGKID(CLIENTE, FAZENDA, TALHAO, "00", "FLG", l.NOME);

                        var feat = new Teltano.GeoAPI.Point()
                        {
                            point = l.PONTOS[0].ToTcgPoint(4326, EPSG_OUT)
                        };
                        feat.Attributes = AddDefaultAtts(l.NOME, null, null, null, flgId);
                        features.AddFeature(feat);
                    }
                    break;

                case Teltano.GeoAPI.GeometryType.Line:
                    foreach (LINHAS l in LLinhas)
                    {
                        string adaId = null;
                        string group = "00";

                        // Only adaptive curves ("ADA") get an AGKID, with a group number looked up
                        // from the client, farm, field and name against an empty field list. Other
                        // lines pass a null AGKID, so no AGKID attribute is added.
                        if (l.PRODUTO == "ADA")
                        {
                            group = AdaptiveCurveExtension.ExtractAdaptiveGroupNumber(new List<Teltano.FieldData.Field>(), CLIENTE, FAZENDA, TALHAO, l.NOME).Item2;
                            adaId = Database.CreateAGKID(CLIENTE, FAZENDA, TALHAO, group, l.PRODUTO, l.NOME);
                        }

                        var feat = new Teltano.GeoAPI.Line()
                        {
                            Points = l.PONTOS.ToTcgPoint(4326, EPSG_OUT)
                        };
                        feat.Attributes = AddDefaultAtts(l.NOME, null, null, null, adaId);
                        features.AddFeature(feat);
                    }
                    break;

                case Teltano.GeoAPI.GeometryType.Polygon:
                    foreach (LINHAS l in LLinhas)
                    {
                        string prodKid = String.Empty;
                        // BIN-P and BIN-NP both become product "BIN", with "P" or "NP" as the
                        // extra id part. FLG polygons also map to BIN with "NP". Every other
                        // product keeps its own code, with group "00".
                        switch (l.PRODUTO)
                        {
                            case "BIN-P":   // compatibilidade: binarios sao processados como produto BIN, com NAME diferenciando se eh P ou NP
                                prodKid = Database.CreateAGKID(CLIENTE, FAZENDA, TALHAO, "00", "BIN", l.NOME, "P");
                                break;
                            case "BIN-NP": // compatibilidade: binarios sao processados como produto BIN, com NAME diferenciando se eh P ou NP
                            case "FLG":
                                prodKid = Database.CreateAGKID(CLIENTE, FAZENDA, TALHAO, "00", "BIN", l.NOME, "NP");
                                break;
                            default:
                                prodKid = Database.CreateAGKID(CLIENTE, FAZENDA, TALHAO, "00", l.PRODUTO, l.NOME);
                                break;
                        }
                        var feat = new Teltano.GeoAPI.Polygon()
                        {
                            OuterRing = l.PONTOS.ToTcgPoint(4326, EPSG_OUT)
                        };

                        feat.Attributes = AddDefaultAtts(l.NOME, null, null, null, prodKid);
                        features.AddFeature(feat);
                    }
                    break;
                // Same AGKID rules as the Polygon case, but each LINHAS is wrapped as a
                // MultiPolygon holding a single polygon, built from the outer ring only.
                case Teltano.GeoAPI.GeometryType.MultiPolygon:
                    foreach (LINHAS l in LLinhas)
                    {
                        string prodKid = String.Empty;
                        switch (l.PRODUTO)
                        {
                            case "BIN-P":   // compatibilidade: binarios sao processados como produto BIN, com NAME diferenciando se eh P ou NP
                                prodKid = Database.CreateAGKID(CLIENTE, FAZENDA, TALHAO, "00", "BIN", l.NOME, "P");
                                break;
                            case "BIN-NP": // compatibilidade: binarios sao processados como produto BIN, com NAME diferenciando se eh P ou NP
                            case "FLG":
                                prodKid = Database.CreateAGKID(CLIENTE, FAZENDA, TALHAO, "00", "BIN", l.NOME, "NP");
                                break;
                            default:
                                prodKid = Database.CreateAGKID(CLIENTE, FAZENDA, TALHAO, "00", l.PRODUTO, l.NOME);
                                break;
                        }
                        var poly = new Teltano.GeoAPI.Polygon()
                        {
                            OuterRing = l.PONTOS.ToTcgPoint(4326, EPSG_OUT)
                        };

                        var feat = new Teltano.GeoAPI.MultiPolygon();
                        feat.Polygons.Add(poly);
                        feat.Attributes = AddDefaultAtts(l.NOME, null, null, null, prodKid);
                        features.AddFeature(feat);
                    }
                    break;
            }
            return features;
        }

        /// <summary>
        /// Turns logged SpatialValue points into point features whose attributes are the defaults
        /// plus every meter value. Numeric text becomes doubles, and column names are passed
        /// through the unique-name and length handling.
        /// </summary>
        private Featureset ToFeatureset(List<SpatialValue> LPontos, string CLIENTE, string FAZENDA,
            string TALHAO, string OPERACAO, int EPSG_OUT = 4326)
        {
            Featureset features = new Featureset(Teltano.GeoAPI.GeometryType.Point);
            features.EPSG = EPSG_OUT;

            // Add fields missing on some SpatialValues
            Database.AddMissingFields(LPontos);


            // The renamed column list is read by each attribute's position i. So each point's atts
            // must be in the same order as the keys from SearchUnique, or names shift onto the
            // wrong values.
            List<string> uniqueField = Database.SearchUnique(LPontos.ToList());
            List<string> newUniqueField = new List<string>();

            Database.TreatColumnsNoCharLimit(uniqueField.ToArray(), out newUniqueField);

            foreach (SpatialValue p in LPontos)
            {
                var feat = new Teltano.GeoAPI.Point();
                var myPoint = new Teltano.FieldData.Point(p.longitude, p.latitude, p.elevation);
                feat.point = CS_Convertion.Reproject(myPoint, 4326, EPSG_OUT);
                // The NAME meter value, when present, becomes the feature's NAME attribute.
                // Without it, NAME is set to an empty string, not left out.
                var intensity = p.atts.Find(x => x.key == "NAME");

                string name = "";
                if (intensity != null)
                {
                    name = intensity.value;
                }
                // productId goes in as PRODUTO, so a null or empty id adds no PRODUCT attribute.
                feat.Attributes = AddDefaultAtts(name, OPERACAO, p.productId, p.timeStamp);


                for (int i = 0; i < p.atts.Count; i++)
                {
                    MeterValue att = p.atts[i];
                    // Skipped because NAME was already added through AddDefaultAtts just above.
                    if (att.key == "NAME")//Nome dos produtos que ficou da versão anterior onde um produto de cada read de 25feet era criado
                        continue;
                    string key = att.key;
                    object value = att.value;
                    if (att.key == "dtRecordingStatus")
                    {
                        // The recording status is stored as WorkStatus. Its value stays a string,
                        // because keys starting with "dt" are never parsed as numbers.
                        key = "WorkStatus";
                    }
                    else
                    {
                        key = newUniqueField[i];
                        double doubleV;
                        // Non-"dt" values that parse with NumberStyles.Any in _invariantCulture
                        // become doubles. "12.5" becomes 12.5, and "1,000" becomes 1000 because
                        // commas count as thousands separators. Anything else stays text.
                        if ((!att.key.StartsWith("dt")) &&
                            double.TryParse(att.value, System.Globalization.NumberStyles.Any, _invariantCulture,
                                out doubleV))
                        {
                            value = doubleV;
                        }
                    }

                    feat.Attributes.Add(new AttributeGeoAPI(key, value));
                }

                features.AddFeature(feat);
            }

            return features;
        }

        /// <summary>
        /// Every list starts with CLIENT, FARM and FIELD, in that order, from the class's CLIENTE,
        /// FAZENDA and TALHAO members. The optional attributes follow in a fixed order: AGKID,
        /// NAME, OPERATION, PRODUCT, DATE.
        /// </summary>
        private List<AttributeGeoAPI> AddDefaultAtts(string NOME = null, string OPERACAO = null,
            string PRODUTO = null, DateTime? DATA = null,
            string AGKID = null)
        {
            var res = new List<AttributeGeoAPI>
            {
                new AttributeGeoAPI("CLIENT", CLIENTE),
                new AttributeGeoAPI("FARM", FAZENDA),
                new AttributeGeoAPI("FIELD", TALHAO),
            };

            // AGKID, NAME and OPERATION are left out only when null. An empty string is still
            // added as an attribute.
            if (AGKID != null)
            {
                res.Add(new AttributeGeoAPI("AGKID", AGKID));
            }
            if (NOME != null)
            {
                res.Add(new AttributeGeoAPI("NAME", NOME));
            }
            if (OPERACAO != null)
            {
                res.Add(new AttributeGeoAPI("OPERATION", OPERACAO));
            }
            // Unlike the attributes above, an empty product string is also left out.
            if (!String.IsNullOrEmpty(PRODUTO))
            {
                res.Add(new AttributeGeoAPI("PRODUCT", PRODUTO));
            }
            if (DATA != null && DATA.HasValue)
            {
                res.Add(new AttributeGeoAPI("DATE", DATA.Value));
            }
            return res;
        }

        /// <summary>
        /// Exact, case-sensitive matching of ADAPT object and operation names to translation keys.
        /// Any other text, including null, comes back as given.
        /// </summary>
        internal static string NomeAmigavel(string original)
        {
            string result = original;
            if (original == "Boundary")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Boundary");
            }
            else if (original == "AdaptiveCurve")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_AdaptiveCurve");
            }
            else if (original == "AbCurve")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_AbCurve");
            }
            else if (original == "AbLine")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_AbLine");
            }
            else if (original == "CenterPivot")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Pivot");
            }
            else if (original == "Weeds")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Weeds");
            }
            else if (original == "Rocks")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Rocks");
            }
            else if (original == "Baling")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Baling");
            }
            else if (original == "CropProtection")
            {
                // CropProtection deliberately shares the Fertilizing key, just as ForageHarvesting
                // shares Harvesting below.
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Fertilizing");
            }
            else if (original == "Fertilizing")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Fertilizing");
            }
            else if (original == "ForageHarvesting")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Harvesting");
            }

            else if (original == "Harvesting")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Harvesting");
            }

            else if (original == "Irrigation")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Irrigation");
            }
            else if (original == "Mowing")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Mowing");
            }
            else if (original == "SowingAndPlanting")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Planting");
            }
            else if (original == "Swathing")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Swathing");
            }
            else if (original == "Tillage")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Tillage");
            }
            else if (original == "Transport")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Transport");
            }
            else if (original == "DataCollection")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_DataCollection");
            }
            else if (original == "Unknown")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Unknown");
            }
            else if (original == "Wrapping")
            {
                result = AGK_Translation_Loader.I18n.TXT("@Adapt_obj_Wrapping");
            }

            // The translation is returned as it comes. Unlike the Flags constructor, there is no
            // fallback here when the catalog returns an empty string.
            return result;
        }
    }
}
