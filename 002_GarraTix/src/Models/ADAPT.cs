/*
 * Converts one logged field operation from the loaded ADAPT data model into a point featureset
 * tagged with a coordinate system. First it follows the logged data's summary to a device
 * configuration and device element, which yields an operation name or an implement width in
 * metres. Then, for each OperationData, it checks the coordinate system against the first non-zero
 * position and collects product names. Each spatial record is thinned, positioned and, when
 * ckbAtts is set, given normalised meter readings plus derived width, recording status, distance
 * and speed. The points are then merged, grouped by product and converted. Along the way it reads
 * and updates shared fields: _dataModel, _catalog, EPSG_OUT, _impWidth and the import counters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.ApplicationDataModel.Common;
using AgGateway.ADAPT.ApplicationDataModel.Documents;
using AgGateway.ADAPT.ApplicationDataModel.Equipment;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using AgGateway.ADAPT.PluginManager;
using AgGateway.ADAPT.Representation;
using AgGateway.ADAPT.Representation.UnitSystem.ExtensionMethods;
using Teltano.FieldData;
using Teltano.GeoAPI;
using Teltano.GeoAPI.Tables;
using Teltano.Utils;
using CommonRepresentations = AgGateway.ADAPT.ApplicationDataModel.Representations;
using Point = Teltano.FieldData.Point;

namespace GarraTix.Models
{
    partial class ADAPT
    {
        private (bool flag, Featureset featureset) ExtraiDadosOperacaoISOXML(OperacaoCampo operacao)
        {
            Featureset featureset = new Featureset(GeometryType.Points);
            bool ret = false;
            // Metre unit used as the target whenever an implement width is converted, so every
            // width this method handles ends up in metres.
            UnitOfMeasure im = new UnitOfMeasure() { Code = "m", Dimension = UnitOfMeasureDimensionEnum.Distance, IsReferenceForDimension = false, Offset = 0, Scale = 0 };
            string NomeOperacao = string.Empty;
            var points = new SpatialValue[] { };
            int qtSpatialRecords = 0;
            double impWidth = 0;
            // Only the first entry of LOGS is used, both for the summary lookup and for releasing
            // spatial data at the end, so LOGS must hold at least one item or the indexer throws.
            @LoggedData loggeddata = operacao.LOGS[0];

            // The lookup chain keeps only the first match at every level: the summary whose Id
            // matches the logged data's SummaryId, its first SummaryData, that entry's first
            // metered value, and that value's DeviceConfigurationId. From there it reaches the
            // configuration and its DeviceElement. If any step finds nothing, the operation name
            // falls back to the catalog description and no configured width is set.
            var summaryList = _dataModel.Documents.Summaries.Where(x => x.Id.ReferenceId == loggeddata.SummaryId)?.ToList();

            if (summaryList.Count > 0)
            {
                var summaryData = summaryList[0].SummaryData?.ToList();
                if (summaryData.Count > 0)
                {
                    var meteredValues = summaryData[0].Values?.ToList();
                    if (meteredValues.Count > 0)
                    {
                        var confId = meteredValues[0].DeviceConfigurationId;
                        if (confId != null)
                        {
                            var element_configs = _dataModel.Catalog.DeviceElementConfigurations.Where(x => x.Id.ReferenceId == confId)?.ToList();
                            if (element_configs.Count > 0)
                            {
                                List<DeviceElement> devs = _dataModel.Catalog.DeviceElements.Where(x => x.Id.ReferenceId == element_configs[0].DeviceElementId)?.ToList();
                                if (devs.Count > 0)
                                {
                                    DeviceElement DADOS_IMPLEMENTO = devs[0];
                                    // The element type decides what is taken. A machine gives the
                                    // operation name from its Description, or from its
                                    // SerialNumber when there is no Description. An implement
                                    // gives the configured width. Any other type gives the
                                    // configuration's description as the name.
                                    if (DADOS_IMPLEMENTO.DeviceElementType == DeviceElementTypeEnum.Machine)
                                    {
                                        //Dispositivo
                                        if (DADOS_IMPLEMENTO.Description != null)
                                        {
                                            NomeOperacao = DADOS_IMPLEMENTO.Description; //Descrição do Dispositivo
                                        }
                                        else
                                        {
                                            if (DADOS_IMPLEMENTO.SerialNumber != null)
                                            {
                                                NomeOperacao = DADOS_IMPLEMENTO.SerialNumber; //Serial do Dispositivo
                                            }
                                        }
                                    }
                                    else if (DADOS_IMPLEMENTO.DeviceElementType == DeviceElementTypeEnum.Implement)
                                    {
                                        //Implemento
                                        ImplementConfiguration implementoConfiguration = (ImplementConfiguration)element_configs[0];
                                        // The direct cast above throws InvalidCastException if the
                                        // configuration is not an ImplementConfiguration, so this
                                        // branch relies on implement elements having implement
                                        // configurations.
                                        if (implementoConfiguration != null)
                                        {
                                            if (implementoConfiguration.Width != null)
                                            {
                                                // When Width is represented as vrRowWidth,
                                                // PhysicalWidth is used instead, if present. Either
                                                // value is converted to metres through the im unit,
                                                // for example a width given in centimetres as 1200
                                                // becomes 12.
                                                if (implementoConfiguration.Width.Representation.Code != "vrRowWidth")
                                                    impWidth = implementoConfiguration.Width.Value.ConvertToUnit(im.ToInternalUom());
                                                else
                                                if (implementoConfiguration.PhysicalWidth != null)
                                                    impWidth = implementoConfiguration.PhysicalWidth.Value.ConvertToUnit(im.ToInternalUom());
                                            }
                                        }
                                    }
                                    else
                                    {
                                        //Unknow
                                        NomeOperacao = element_configs[0].Description;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Fallback when the device lookup gave no name, or gave an empty one.
            if (String.IsNullOrEmpty(NomeOperacao))
            {
                NomeOperacao = _dataModel.Catalog.Description;
            }

            // Each OperationData is processed in turn, and its points are appended to points.
            // impWidth carries over from one OperationData to the next, as does EPSG_OUT.
            foreach (OperationData item in operacao.LOPDATAS)
            {
                foreach (SpatialRecord Coord in item.GetSpatialRecords())
                {
                    if (Coord != null)
                    {
                        double lat = ((AgGateway.ADAPT.ApplicationDataModel.Shapes.Point)Coord.Geometry).Y;
                        double lon = ((AgGateway.ADAPT.ApplicationDataModel.Shapes.Point)Coord.Geometry).X;
                        // Only the first record with non-zero latitude and longitude is checked,
                        // because the break leaves just this inner loop. CS_CHECK may replace
                        // EPSG_OUT. A failed check ends the whole method with false and the
                        // featureset as built so far.
                        if (lat != 0 && lon != 0)
                        {
                            var pair = IMPORT.CS_CHECK(lat, lon, EPSG_OUT);
                            var okepsg = pair.Item1;
                            EPSG_OUT = pair.Item2;
                            if (!okepsg)
                            {
                                return (false, featureset);
                            }
                            else
                            {
                                featureset.EPSG = EPSG_OUT;
                                break;
                            }
                        }
                    }
                }

                List<string> names = new List<string>();

                List<SpatialValue> spatialValues = new List<SpatialValue>();

                // Keeps the width taken from the device configuration, because
                // ProcessImplementSections overwrites impWidth through its out parameter.
                double impWidthAux = impWidth;

                // Tratamento quando o PRODUTO é nulo
                List<DeviceElementUse> deviceElementUsesBySection = ProcessImplementSections(item, _catalog, out impWidth);
                // Maps each section's DeviceElementUse to the working data read for it. Its keys
                // drive the per-record meter loop below.
                Dictionary<DeviceElementUse, List<WorkingData>> AttBySection = GetMetersBySection(deviceElementUsesBySection);
                // A positive configured width wins over the section-derived one. For example, a
                // configured 12 m with sections giving 9 m keeps 12, while a configured 0 takes
                // the 9 from the sections.
                if ((impWidth != impWidthAux) && impWidthAux > 0) impWidth = impWidthAux;
                // Builds the distinct product names in ProductIds order; the first one later
                // becomes each point's productId. Products missing from the catalog are skipped.
                foreach (var prod in item.ProductIds)
                {
                    var products = _catalog.Products.FirstOrDefault(x => x.Id.ReferenceId == prod);

                    if (products != null)
                    {
                        AgGateway.ADAPT.ApplicationDataModel.Products.CropVarietyProduct variedade = null;
                        // With no Description, a variety product contributes the Name of the crop
                        // found through its CropId. The first crop lookup returns null when no
                        // crop matches, and reading Name then throws.
                        if (products.Description == null)
                        {
                            if (products.ProductType != AgGateway.ADAPT.ApplicationDataModel.Products.ProductTypeEnum.Variety)
                            {
                                if (!names.Contains(products.Description))
                                {
                                    names.Add(products.Description);
                                }
                            }
                            else
                            {
                                variedade = (AgGateway.ADAPT.ApplicationDataModel.Products.CropVarietyProduct)products;
                                AgGateway.ADAPT.ApplicationDataModel.Products.Crop cultura = _catalog.Crops.FirstOrDefault(x => x.Id.ReferenceId == variedade.CropId);
                                if (!names.Contains(cultura.Name))
                                {
                                    names.Add(cultura.Name);
                                }
                            }
                        }
                        else
                        {
                            if (!names.Contains(products.Description))
                            {
                                names.Add(products.Description);
                            }
                        }
                    }
                }


                // recupera as leituras de AttData
                try
                {

                    // A (0,0) position marks "no previous point yet", so the first valid record of
                    // each OperationData only seeds last_position and last_timestamp, and gets
                    // zero speed and distance.
                    Point last_position = new Point(0, 0);
                    DateTime last_timestamp = new DateTime();

                    foreach (var spatialRecord in item.GetSpatialRecords())
                    {
                        try
                        {
                        double? distance = 0;
                        double traveled = 0, speed = 0;
                        // qtSpatialRecords counts every raw record across all OperationData,
                        // including records later skipped for zero coordinates, so the thinning
                        // pattern runs over the raw sequence.
                        qtSpatialRecords++;
                        if (_percent != 100)
                        {
                            // Only records whose count leaves remainder 1 are kept. For example,
                            // with _fator 4 the kept records are 1, 5, 9 and so on, and records 2,
                            // 3, 4, 6 and so on are skipped before being counted as imported.
                            double fator = qtSpatialRecords % _fator;
                            if ((fator) == 0 || (fator) > 1)
                                continue;

                        }
                        //Standart AgRoutines
                        _qtPontosImportados++;       //Standart AgRoutines

                        List<MeterValue> atts = new List<MeterValue>();

                        double lat = ((AgGateway.ADAPT.ApplicationDataModel.Shapes.Point)spatialRecord.Geometry).Y;
                        double lon = ((AgGateway.ADAPT.ApplicationDataModel.Shapes.Point)spatialRecord.Geometry).X;
                        // A zero latitude or longitude undoes the increment just made, so such
                        // records are neither imported nor added.
                        if (lat == 0 || lon == 0)
                        {
                            _qtPontosImportados--;       //Standart AgRoutines
                            continue;                   //Standart AgRoutines
                        }
                        double? elevation = ((AgGateway.ADAPT.ApplicationDataModel.Shapes.Point)spatialRecord.Geometry).Z;

                        var time = spatialRecord.Timestamp;
                        if (ckbAtts)
                        {
                            // Positions are compared in UTM so Distance returns metres.
                            // last_position and last_timestamp move forward on every record that
                            // reaches here, including thinned-in records right after skipped ones.
                            Point new_position = new Point(lon, lat).ToUtm();
                            if (last_position.X != 0 && last_position.Y != 0)
                            {
                                var elapsedTime = time.Subtract(last_timestamp);
                                var tmspImporField = elapsedTime.TotalSeconds;
                                traveled = new_position.Distance(last_position);
                                last_timestamp = time;
                                last_position = new_position;

                                if (traveled > 0 && tmspImporField > 0)
                                {
                                    // Metres per second times 3.6 gives km/h. For example, 10 m
                                    // travelled in 2 s gives 5 m/s, which is 18 km/h. Zero
                                    // distance or a non-positive time step leaves speed at 0.
                                    speed = (traveled / (tmspImporField)) * 3.6;
                                }
                            }
                            else
                            {
                                last_timestamp = time;
                                last_position = new_position;
                            }

                            // Every working data item of every section is read for this record. A
                            // null reading adds nothing, and when sections share a key only the
                            // first reading kept survives, because of the duplicate check further
                            // down.
                            foreach (var api in AttBySection.Keys)
                            {
                                foreach (var workingData in AttBySection[api])
                                {
                                    MeterValue objMeterValue;
                                    var value = spatialRecord.GetMeterValue(workingData);
                                    if (value != null)
                                    {
                                        objMeterValue = new MeterValue();


                                        // Key choice: codes starting with vr or dti, compared
                                        // case-insensitively, are kept as the key. Other codes
                                        // become dtRecordingStatus when the description starts
                                        // with "In Work" or the code is already dtRecordingStatus.
                                        // They become the description itself when it starts with
                                        // "Fuel", and stay the code otherwise.
                                        if (!(workingData.Representation.Code.StartsWith("vr", StringComparison.InvariantCultureIgnoreCase) || workingData.Representation.Code.StartsWith("dti", StringComparison.InvariantCultureIgnoreCase)))
                                        {
                                            if (workingData.Representation.Description != null)
                                            {
                                                if (workingData.Representation.Description.StartsWith("In Work", StringComparison.InvariantCultureIgnoreCase) | workingData.Representation.Code == "dtRecordingStatus")
                                                {
                                                    objMeterValue.key = "dtRecordingStatus";
                                                }
                                                else if (workingData.Representation.Description.StartsWith("Fuel", StringComparison.InvariantCultureIgnoreCase))
                                                {
                                                    objMeterValue.key = workingData.Representation.Description;
                                                }
                                                else
                                                {
                                                    objMeterValue.key = workingData.Representation.Code;
                                                }
                                            }
                                            else
                                            {
                                                objMeterValue.key = workingData.Representation.Code;
                                            }
                                        }
                                        else
                                        {
                                            objMeterValue.key = workingData.Representation.Code;
                                        }

                                        // For enumerated data, value holds the enumeration
                                        // member's Value text and unit holds its numeric Code.
                                        // Both are empty when the reading is not an
                                        // EnumeratedValue.
                                        if (workingData is EnumeratedWorkingData)
                                        {
                                            var valEnum = value as AgGateway.ADAPT.ApplicationDataModel.Representations.EnumeratedValue;
                                            objMeterValue.value = valEnum != null ? valEnum.Value.Value.ToString(_invariantCulture).Trim() : "";
                                            objMeterValue.unit = valEnum == null ? "" : valEnum.Value.Code.ToString(_invariantCulture).Trim();
                                        }
                                        else
                                        {
                                            var val = value as CommonRepresentations.NumericRepresentationValue;

                                            // A key starting with "E" is replaced by the
                                            // user-provided unit code, but only when that code
                                            // keeps at least one letter, digit, underscore or
                                            // hyphen after the regex strips all other characters.
                                            if (objMeterValue.key.StartsWith("E", StringComparison.InvariantCultureIgnoreCase) & val.UserProvidedUnitOfMeasure.Code != null && !String.IsNullOrEmpty(Regex.Replace(val.UserProvidedUnitOfMeasure.Code, "[^A-Za-z0-9_-]", "")))
                                            {
                                                objMeterValue.key = val.UserProvidedUnitOfMeasure.Code;
                                            }

                                            // The unit scale decides the value text. With scale 1
                                            // the raw value is used. With scale 0 the value goes
                                            // through ConverteUnidade, and its unit output is
                                            // ignored. With any other scale, units starting with
                                            // "kg" or "l" keep the raw value while the rest are
                                            // multiplied, so 250 with scale 0.01 in "m" becomes
                                            // 2.5.
                                            var scale = val.UserProvidedUnitOfMeasure.Scale;
                                            if (scale == 1)
                                            {
                                                objMeterValue.value = val == null ? "" : val.Value.Value.ToString(_invariantCulture).Trim();
                                            }
                                            else if (scale == 0)
                                            {
                                                ConverteUnidade(val.Value.Value, val.UserProvidedUnitOfMeasure.Code.Trim(), out double output, out string unit);
                                                objMeterValue.value = output.ToString(_invariantCulture).Trim();
                                            }
                                            else
                                            {

                                                if (val.UserProvidedUnitOfMeasure.Code != null)
                                                {
                                                    if (val.UserProvidedUnitOfMeasure.Code.StartsWith("kg", StringComparison.InvariantCultureIgnoreCase) || val.UserProvidedUnitOfMeasure.Code.StartsWith("l", StringComparison.InvariantCultureIgnoreCase))
                                                    {
                                                        objMeterValue.value = val == null ? "" : val.Value.Value.ToString(_invariantCulture).Trim();
                                                    }
                                                    else
                                                    {
                                                        objMeterValue.value = val == null ? "" : (val.Value.Value * scale).ToString(_invariantCulture).Trim();
                                                    }
                                                }
                                                else
                                                {
                                                    objMeterValue.value = val == null ? "" : (val.Value.Value * scale).ToString(_invariantCulture).Trim();
                                                }
                                            }
                                            // The unit text prefers the user-provided unit code,
                                            // then the model's own unit code, then an empty
                                            // string.
                                            if (val != null)
                                            {
                                                if (val.UserProvidedUnitOfMeasure.Code != null)
                                                {
                                                    objMeterValue.unit = val.UserProvidedUnitOfMeasure.Code.ToString().Trim();
                                                }
                                                else if (val.Value.UnitOfMeasure.Code != null)
                                                {
                                                    objMeterValue.unit = val.Value.UnitOfMeasure.Code.ToString().Trim();
                                                }
                                                else
                                                {
                                                    objMeterValue.unit = "";
                                                }
                                            }
                                            else
                                            {
                                                objMeterValue.unit = "";
                                            }

                                            // Rate, yield and speed keys get normalised units.
                                            // Actual application and seed rates are renamed to
                                            // IMPORT.RATEACTUAL_ATT, and target or set-point rates
                                            // to IMPORT.RATETARGET_ATT. The source unit is always
                                            // taken from the model's UnitOfMeasure, not from the
                                            // user-provided unit.
                                            if (objMeterValue.key == "vrAppRateMassActual" || objMeterValue.key == "vrAppRateMassTarget" || objMeterValue.key == "vrAppRateVolumeActual" || objMeterValue.key == "vrAppRateVolumeTarget" || objMeterValue.key == "vrAppRateVolumeSetPoint" ||
                                                objMeterValue.key == "vrSeedRateMassActual" || objMeterValue.key == "vrSeedRateMassTarget" || objMeterValue.key == "vrSeedRateSeedsActual" || objMeterValue.key == "vrSeedRateSeedsTarget" || objMeterValue.key == "vrSeedRateSeedsSetPoint" ||
                                                objMeterValue.key == "vrAreaProductivity" || objMeterValue.key == "vrMassProductivity" || objMeterValue.key == "vrYieldWetMassFlow" || objMeterValue.key == "vrYieldMassPerArea" || objMeterValue.key == "vrYieldWetMassPerArea" || objMeterValue.key == "vrYieldWetMass" || objMeterValue.key == "vrYieldRawMassCanePerArea" || objMeterValue.key == "vrYieldRawMassCane" ||
                                                objMeterValue.key == "vrWheelSpeed" || objMeterValue.key == "vrVehicleSpeed" || objMeterValue.key == "vrGPSSpeed")
                                            {
                                                if (objMeterValue.key == "vrAppRateMassActual" || objMeterValue.key == "vrAppRateVolumeActual" ||
                                                    objMeterValue.key == "vrSeedRateMassActual" || objMeterValue.key == "vrSeedRateSeedsActual")
                                                {
                                                    objMeterValue.key = IMPORT.RATEACTUAL_ATT;
                                                }
                                                else if (objMeterValue.key == "vrAppRateMassTarget" || objMeterValue.key == "vrAppRateVolumeTarget" || objMeterValue.key == "vrAppRateVolumeSetPoint" ||
                                                         objMeterValue.key == "vrSeedRateMassTarget" || objMeterValue.key == "vrSeedRateSeedsTarget" || objMeterValue.key == "vrSeedRateSeedsSetPoint")
                                                {
                                                    objMeterValue.key = IMPORT.RATETARGET_ATT;
                                                }

                                                var unitFrom = TeltanoMath.UnitNameFromAdapt(val.Value.UnitOfMeasure.Code);

                                                var unitTo = unitFrom;
                                                // Target-unit table: area volumes go to l/ha,
                                                // volumes to l, area masses to kg/ha, masses to kg,
                                                // mass flows to kg/hr or kg/s, acres to ha, acre
                                                // rates to ha/hr, seeds per acre to seeds/ha, and
                                                // speeds to km/h. For example, a unitFrom of "g/ha"
                                                // becomes "kg/ha". Any other unit keeps unitFrom as
                                                // its target.
                                                if (unitFrom == "mm3/m2" || unitFrom == "cm3/m2" || unitFrom == "l/m2" || unitFrom == "ml/ha")
                                                    unitTo = "l/ha";
                                                else if (unitFrom == "mm3" || unitFrom == "cm3" || unitFrom == "m3")
                                                    unitTo = "l";
                                                else if (unitFrom == "mg/m2" || unitFrom == "g/m2" || unitFrom == "g/ha" || unitFrom == "mg/ha" || unitFrom == "lb/ac" || unitFrom == "lb/ha")
                                                    unitTo = "kg/ha";
                                                else if (unitFrom == "mg" || unitFrom == "g" || unitFrom == "lb")
                                                    unitTo = "kg";
                                                else if (unitFrom == "lb/hr")
                                                    unitTo = "kg/hr";
                                                else if (unitFrom == "mg/s" || unitFrom == "mg/sec" || unitFrom == "g/s" || unitFrom == "g/sec" || unitFrom == "lb/s" || unitFrom == "lb/sec")
                                                    unitTo = "kg/s";
                                                else if (unitFrom == "ac/h" || unitFrom == "ac/hr")
                                                    unitTo = "ha/hr";
                                                else if (unitFrom == "seeds/ac")
                                                    unitTo = "seeds/ha";
                                                else if (unitFrom == "ac")
                                                    unitTo = "ha";
                                                else if (unitFrom == "m/s" || unitFrom == "m/sec" || unitFrom == "meters per second" || unitFrom == "mi/h" || unitFrom == "mi/hr")
                                                    unitTo = "km/h";


                                                // A value of exactly "0" skips ConvertUnit, since
                                                // zero is zero in any unit, but the unit is still
                                                // rewritten to the target so all points carry the
                                                // same unit.
                                                if (objMeterValue.value != "0")
                                                {
                                                    var outputValue = TeltanoMath.ConvertUnit(objMeterValue.value, unitFrom, unitTo);
                                                    objMeterValue.value = outputValue;
                                                    objMeterValue.unit = unitTo;
                                                }
                                                else
                                                {
                                                    objMeterValue.unit = unitTo;
                                                }
                                            }
                                            else if (objMeterValue.key == "0046" || objMeterValue.key == "vrWorkingWidthActual")
                                            {
                                                // impWidth only grows. It is the widest value seen
                                                // so far across records and OperationData, and it
                                                // replaces the reading's own value. For example,
                                                // readings of 12 then 10 with a starting width of 9
                                                // report 12 both times.
                                                var newImpWidth = val.Value.ConvertToUnit(im.ToInternalUom());
                                                if (impWidth < newImpWidth)
                                                {
                                                    impWidth = newImpWidth;
                                                }
                                                if (impWidth > 0)
                                                {
                                                    objMeterValue.value = impWidth.ToString(_invariantCulture);
                                                    objMeterValue.unit = "m";
                                                }
                                            }
                                        }



                                        // Only the first value per key is kept for a record, so a
                                        // later section cannot overwrite an earlier one.
                                        if (atts.Find(x => x.key == objMeterValue.key) == null)
                                            atts.Add(objMeterValue);

                                    }
                                }
                            }


                            // When the meters supplied no vrWidth, the current widest width is
                            // added without a unit. Nothing is added while the width is still 0.
                            if (impWidth > 0)
                            {
                                MeterValue rateWidth = atts.Find(x => x.key == "vrWidth");
                                if (rateWidth == null)
                                {
                                    rateWidth = new MeterValue { key = "vrWidth", value = impWidth.ToString(_invariantCulture) };
                                    atts.Add(rateWidth);
                                }
                            }


                            // Every point ends up with a recording status. When it is missing, the
                            // value "1" with unit 5003 is added. An existing "0" gets unit 5004
                            // and "1" gets 5003, while any other value keeps its unit.
                            MeterValue recordingStatus = atts.Find(x => x.key == "dtRecordingStatus");
                            if (recordingStatus == null)
                            {
                                recordingStatus = new MeterValue();
                                recordingStatus.key = "dtRecordingStatus";
                                recordingStatus.unit = "5003";
                                recordingStatus.value = "1";
                                atts.Add(recordingStatus);
                            }
                            else
                            {
                                if (recordingStatus.value == "0")
                                    recordingStatus.unit = "5004";
                                else if (recordingStatus.value == "1")
                                    recordingStatus.unit = "5003";
                            }


                            string product = "";
                            if (names.Count > 0)
                                product = names[0];   // O PRODUTO SERÁ O PRIMEIRO PRODUTO DA LISTA

                            // With WORKSTATUS off, points whose status unit is 5004 are moved from
                            // the imported count to the ignored count and are not added.
                            if (WORKSTATUS == false)
                            {
                                MeterValue val = atts.Find(x => x.key == "dtRecordingStatus");
                                if (val != null && val.unit == "5004")
                                {
                                    _qtPontosImportados--;     //Standart AgRoutines
                                    _qtPontosIgnorados++;     //Standart AgRoutines
                                    continue;
                                }
                            }

                            // distance is set to 0 at the start of every record, so this block
                            // runs for each record that gets here. It adds the UTM distance in
                            // metres and the computed speed in km/h only when the meters did not
                            // already supply those keys.
                            if (distance == 0)
                            {
                                distance = traveled;   //Standart AgRoutines

                                MeterValue rateDistance = atts.Find(x => x.key == "vrDistanceTraveled");
                                if (rateDistance == null)
                                {
                                    rateDistance = new MeterValue { key = "vrDistanceTraveled", unit = "m", value = Convert.ToString(distance, _invariantCulture) };
                                    atts.Add(rateDistance);
                                }

                                MeterValue rateVehicleSpeed = atts.Find(x => x.key == "vrVehicleSpeed");
                                if (rateVehicleSpeed == null)
                                {
                                    rateVehicleSpeed = new MeterValue { key = "vrVehicleSpeed", unit = "km/h", value = Convert.ToString(speed, _invariantCulture) };
                                    atts.Add(rateVehicleSpeed);
                                }
                            }

                            // The productId is the first collected product name, or empty when
                            // there is none. The group selection at the end therefore only keeps
                            // these points when that name equals operacao.PRODUTO.
                            SpatialValue spatialValue = new SpatialValue
                            {

                                productId = product,
                                latitude = lat,
                                longitude = lon,
                                elevation = elevation,
                                atts = atts,
                                timeStamp = time,
                            };

                            lock (spatialValues)
                            {
                                spatialValues.Add(spatialValue);
                            }
                        }
                        else
                        {
                            // Without ckbAtts, no meter, width, status, distance or speed values
                            // are added. The point carries an empty attribute list and
                            // operacao.PRODUTO as its product.
                            SpatialValue spatialValue = new SpatialValue
                            {
                                productId = operacao.PRODUTO,
                                latitude = lat,
                                longitude = lon,
                                elevation = elevation,
                                atts = atts,
                                timeStamp = time
                            };

                            lock (spatialValues)
                            {
                                spatialValues.Add(spatialValue);
                            }
                        }
                        }
                        catch (Exception)
                        {
                            // Any exception while building one record counts it as invalid and
                            // moves on to the next record. The earlier increment of
                            // _qtPontosImportados for that record is not undone here.
                            _qtPtsInvalidos++;       //Standart AgRoutines
                        }
                    }
                }
                catch (Exception)
                {
                    // An exception escaping the record loop itself stops the remaining records of
                    // this OperationData. Points already collected are still appended below.
                    _qtPtsInvalidos++;       //Standart AgRoutines
                }


                var valuesTons = spatialValues;

                points = points.Concat(valuesTons).ToArray();
            }

            // Called only after every OperationData has been read, since all of them come from the
            // same first logged data entry.
            loggeddata.ReleaseSpatialData();
            // Publishes the widest width seen, in metres, through the _impWidth field.
            _impWidth = impWidth;

            points = points.MergeIdenticalPoints();
            // Points are grouped by productId after MergeIdenticalPoints, and the groups are
            // ordered by product.
            var multi = points.OrderBy(x => x.productId).GroupBy(x => x.productId).ToArray();

            if (multi.Length > 0)
            {
                // Only the group whose key equals operacao.PRODUTO is converted. First throws
                // InvalidOperationException when points exist but none carry that product.
                var v1 = multi.First(x => x.Key == operacao.PRODUTO).ToList();

                // When the first two points have different attribute counts, the first is dropped.
                // For example, 5 attributes followed by 7 removes the first point, while equal
                // counts keep both.
                if (v1.Count > 1)
                {
                    var val3 = v1[0].atts.Count;
                    var val4 = v1[1].atts.Count;
                    if (val3 != val4)
                        v1.RemoveAt(0);
                }

                // The featureset is built from these points with the client, farm, field and
                // operation names and the EPSG_OUT code settled by CS_CHECK.
                featureset = ToFeatureset(v1.ToList(), CLIENTE, FAZENDA, TALHAO, operacao.NOME_OPERACAO, EPSG_OUT);
            }
            // Success depends on the _qtPontosImportados counter being positive. The featureset is
            // returned either way.
            if (_qtPontosImportados > 0)
            {
                ret = true;
            }
            return (ret, featureset);
        }
    }
}
