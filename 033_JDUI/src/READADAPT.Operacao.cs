/*
 * Converts one logged operation of a loaded ADAPT data model into located records and passes them
 * to an exporter. ExtraiDadosOperacao reads machine, implement and width from the first log's
 * summary, then reads each OperationData's spatial records, thinning them, dropping empty
 * positions, deriving distance and speed, and turning meter readings into key, value and unit
 * entries with metric conversion. Records from all OperationData are merged, grouped by product
 * name, and the matching group goes to ToJson or ToSHP_Pontos by Program.outputFormat. Form state
 * is shared throughout: _worker and _e for cancelling, the point counters, LFINAL, _impWidth and
 * the checkboxes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using AGK_Translation_Loader;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.ApplicationDataModel.Common;
using AgGateway.ADAPT.ApplicationDataModel.Documents;
using AgGateway.ADAPT.ApplicationDataModel.Equipment;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using AgGateway.ADAPT.ApplicationDataModel.Products;
using AgGateway.ADAPT.ApplicationDataModel.Representations;
using AgGateway.ADAPT.Representation.UnitSystem.ExtensionMethods;
using Teltano.FieldData;
using Teltano.Utils;
using Point = AgGateway.ADAPT.ApplicationDataModel.Shapes.Point;

namespace JD_UI
{
    // Logged operation to points, lines, coverages or JSON: the body 028 (AGK_ISOXML.IMPORT) holds,
    // adapted to this form (ToJson takes an array, the invalid-point counter is qtPtsInvalidos).
    public partial class READADAPT
    {
        /// <summary>
        /// Returns true only when the export step leaves _qtPontosImportados above 0, and lbStatus
        /// then shows the success text; otherwise it shows the empty message. A pending cancel sets
        /// _e.Cancel and returns false at once, with no export. qtPtsInvalidos and
        /// _qtPontosIgnorados are not reset here, so they add up across calls.
        /// </summary>
        private bool ExtraiDadosOperacao(OperacaoCampo operacao)
        {
            // ExportFromADAPT is the return value and stays false on every early return.
            bool ExportFromADAPT = false;
            // Metre unit that every width conversion in this method targets, both the implement
            // width from the header and working-width meter values, so every width held in
            // impWidth is in metres.
            var InternalUom = new UnitOfMeasure
            {
                Code = "m",
                Dimension = UnitOfMeasureDimensionEnum.Length,
                IsReferenceForDimension = false,
                Offset = 0,
                Scale = 0
            };
            // LFINAL is a form field that each OperationData appends to below, so it is emptied at
            // the start of every call.
            LFINAL = new SpatialValue[0];
            _LDados = new List<List<string>>();
            int rnum = 0;
            // These totals stay null until read, which tells 'never seen' from zero: yieldPR and
            // areaPR become non-null only inside the cane-yield step, and the yield dialog after
            // export tests yieldPR.HasValue.
            double? yieldPR = null;
            double? distPR = null;
            double? areaPR = null;
            double? TRASH_TOTAL = null;
            double? YIELD_TOTAL = null;
            string YIELD_UNIT = null;
            // impWidth is in metres, and 0 means no width is known; every later test uses impWidth
            // > 0 for that.
            double impWidth = 0.0;
            // Only the first log supplies the summary header and is released at the end. The
            // points themselves come from every entry in LOPDATAS.
            LoggedData il = operacao.LOGS[0];
            string colheitadeira = string.Empty;
            string implemento = string.Empty;

            // Header
            var summary2 = _dataModel.Documents.Summaries.Where(x => x.Id.ReferenceId == il.SummaryId)?.ToList();
            // The header follows a chain, each time taking the first match: the summary whose id
            // is the log's SummaryId, its first stamped values, their first metered value, that
            // value's device configuration and the configuration's device element. A break
            // anywhere in the chain leaves colheitadeira and implemento empty and impWidth at 0.
            if (summary2.Count > 0)
            {
                List<StampedMeteredValues> hdataLogStamp = summary2[0].SummaryData?.ToList();
                if (hdataLogStamp.Count > 0)
                {
                    List<MeteredValue> listMeteredValues = hdataLogStamp[0].Values?.ToList();
                    if (listMeteredValues.Count > 0)
                    {
                        // Without a DeviceConfigurationId no device is found here, so a width can
                        // only come later, from the implement sections or from working-width
                        // meters.
                        int? id = listMeteredValues[0].DeviceConfigurationId;
                        if (id.HasValue)
                        {
                            var element_configs = _dataModel.Catalog.DeviceElementConfigurations.Where(x => x.Id.ReferenceId == id).ToList();
                            if (element_configs.Count > 0)
                            {
                                var device_elements = _dataModel.Catalog.DeviceElements.Where(x => x.Id.ReferenceId == element_configs[0].DeviceElementId).ToList();
                                if (device_elements.Count > 0)
                                {
                                    DeviceElement device = device_elements[0];
                                    // The element type picks what is read: a Machine gives
                                    // colheitadeira, an Implement gives implemento and impWidth,
                                    // and any other type gives colheitadeira from the
                                    // configuration's description.
                                    if (device.DeviceElementType == DeviceElementTypeEnum.Machine)
                                    {
                                        // Description wins over SerialNumber; with neither,
                                        // colheitadeira stays empty here and the catalog
                                        // description takes its place below.
                                        if (device.Description != null)
                                        {
                                            colheitadeira = device.Description;
                                        }
                                        else if (device.SerialNumber != null)
                                        {
                                            colheitadeira = device.SerialNumber;
                                        }
                                    }
                                    else if (device.DeviceElementType == DeviceElementTypeEnum.Implement)
                                    {
                                        ImplementConfiguration impconfig = (ImplementConfiguration)element_configs[0];
                                        if (impconfig?.Width != null)
                                        {
                                            // For row-width representations, the implement's
                                            // physical width is used instead of the configured
                                            // width. Both are converted to meters through
                                            // InternalUom.
                                            if (impconfig.Width.Representation.Code != "vrRowWidth")
                                            {
                                                impWidth = impconfig.Width.Value.ConvertToUnit(UnitOfMeasureExtensions.ToInternalUom(InternalUom));
                                            }
                                            else if (impconfig?.PhysicalWidth != null)
                                            {
                                                impWidth = impconfig.PhysicalWidth.Value.ConvertToUnit(UnitOfMeasureExtensions.ToInternalUom(InternalUom));
                                            }
                                        }
                                        // implemento takes the description when there is one and
                                        // the serial number otherwise.
                                        if (device.Description != null)
                                        {
                                            implemento = device.Description;
                                        }
                                        else
                                        {
                                            implemento = device.SerialNumber;
                                        }
                                    }
                                    else
                                    {
                                        colheitadeira = element_configs[0].Description;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // When the header yields no machine name, the catalog description is used in its
            // place.
            if (string.IsNullOrEmpty(colheitadeira))
            {
                colheitadeira = _dataModel.Catalog.Description;
            }

            // Each OperationData is handled in turn: its records collect in _L and are appended to
            // LFINAL at the end of the iteration, while impWidth, rnum and the yield totals carry
            // over to the next one.
            foreach (OperationData op in operacao.LOPDATAS)
            {
                // Cancellation is checked per OperationData, per record, per section and per
                // meter, so a cancel stops the work within one meter read and returns without
                // exporting anything.
                if (_worker.CancellationPending)
                {
                    _e.Cancel = true;
                    return ExportFromADAPT;
                }

                // _LINHAS2 holds the distinct product names of this OperationData in ProductIds
                // order; only its first entry becomes the productId of every record it yields.
                List<string> _LINHAS2 = new List<string>();
                // _L is new for each OperationData, so the records of one OperationData reach
                // LFINAL as one block.
                List<SpatialValue> _L = new List<SpatialValue>();

                // A width already known before this OperationData wins over the section width.
                // That width can come from the summary header or from working-width values in
                // earlier records. With 9 m known and 12 m from the sections, 9 m is kept; with 0
                // known, the 12 m is used.
                double tempVal = impWidth;
                var sections = ProcessImplementSections(op, _catalog, out impWidth);
                // actualMeters is keyed by section, each key holding the meters read from every
                // record below; GetMetersBySection builds it from the sections
                // ProcessImplementSections found for this OperationData.
                var actualMeters = GetMetersBySection(sections);
                if (tempVal != impWidth && tempVal > 0)
                    impWidth = tempVal;

                // A product with a description contributes it, and an undescribed variety
                // contributes its crop's name; a name already in the list is not added twice, and
                // products not found in the catalog are ignored.
                foreach (int prod in op.ProductIds)
                {
                    // Produto: Variedades
                    var produto = _catalog.Products.FirstOrDefault(x => x.Id.ReferenceId == prod);
                    if (produto != null)
                    {
                        // variedade is set only when an undescribed product is a Variety, and its
                        // CropId then leads to the crop name.
                        CropVarietyProduct variedade = null;
                        if (produto.Description == null)
                        {
                            if (produto.ProductType == ProductTypeEnum.Variety)
                            {
                                variedade = (CropVarietyProduct)produto;
                                Crop cultura = _catalog.Crops.FirstOrDefault(x => x.Id.ReferenceId == variedade.CropId);
                                if (!_LINHAS2.Contains(cultura.Name))
                                {
                                    _LINHAS2.Add(cultura.Name);
                                }
                            }
                            else if (!_LINHAS2.Contains(produto.Description))
                            {
                                _LINHAS2.Add(produto.Description);
                            }
                        }
                        else if (!_LINHAS2.Contains(produto.Description))
                        {
                            _LINHAS2.Add(produto.Description);
                        }
                    }
                }
                // Outside each record's own try, this try ends the current OperationData on a
                // failure not tied to one record, counts one invalid point, and the records
                // gathered so far are still appended to LFINAL.
                try
                {
                    // pt1 at (0, 0) stands for 'no previous record'; the speed step tests pt1's
                    // coordinates, so the default t1 is never used in a subtraction.
                    Teltano.FieldData.Point pt1 = new Teltano.FieldData.Point(0.0, 0.0);
                    DateTime t1 = new DateTime();
                    // GetSpatialRecords is invoked once per OperationData and its records are read
                    // in order, which the distance and speed step depends on.
                    foreach (SpatialRecord pt in op.GetSpatialRecords.Invoke())
                    {
                        // A failure inside one record counts that record as invalid and moves on
                        // to the next one.
                        try
                        {
                        if (_worker.CancellationPending)
                        {
                            _e.Cancel = true;
                            return ExportFromADAPT;
                        }
                        // distPR is reset for every record, so it is filled afresh either by a
                        // vrDistanceTraveled reading in the cane-yield step or by the computed
                        // distance further down.
                        distPR = 0;
                        // PointsToMark receives the UTM distance in metres and distancia_entre_pt
                        // the seconds since the previous record that reached the speed step; both
                        // stay 0 for the first such record of an OperationData.
                        double PointsToMark = 0;
                        double distancia_entre_pt = 0;
                        double velocidade_vehicle_speed = 0;
                        bool gravaPonto = false;
                        rnum += 1;
                        // Thinning keeps a record only when rnum % _fator is above 0 and at most
                        // 1. With _fator 2 (50%), records 1, 3 and 5 are kept. With _fator 10/3
                        // (30%), records 1, 4 and 7 are kept out of the first ten. rnum runs
                        // across every OperationData of this operation, and it also counts records
                        // that are dropped afterwards as empty.
                        if (_percent != 100)
                        {
                            double PTP = rnum % _fator;
                            if (PTP == 0 || PTP > 1)
                            {
                                continue;
                            }
                        }
                        // The count is raised before the checks below, so each later drop of this
                        // record, for an empty position or an ignored status, takes it back off.
                        _qtPontosImportados += 1;
                        List<MeterValue> measurements = new List<MeterValue>();
                        // The geometry must be an ADAPT Point, with X as longitude and Y as
                        // latitude; another geometry type fails the cast and the record counts as
                        // invalid.
                        double Lat = ((Point)pt.Geometry).Y;
                        double Lon = ((Point)pt.Geometry).X;
                        // Ponto Vazio
                        if (Lat == 0 || Lon == 0)
                        {
                            _qtPontosImportados -= 1;
                            qtPtsInvalidos += 1;
                            continue;
                        }
                        // Altitude may be null and is stored as it is in elevation.
                        double? altitude = ((Point)pt.Geometry).Z;
                        DateTime TIMESTAMP = pt.Timestamp;
                        // The UTM point serves only the distance, which is therefore in metres as
                        // the speed formula needs; the record keeps the geographic latitude and
                        // longitude read above.
                        var utmPt = new Teltano.FieldData.Point(Lon, Lat).ToUtm(false);
                        // Speed is the UTM distance to the previous kept record divided by the
                        // seconds between them, times 3.6 for km/h. For example, 10 m in 2 s gives
                        // 18 km/h. pt1 and t1 start over for each OperationData, so the first kept
                        // record of each one gets distance and speed 0. Thinned-out and empty
                        // records never move pt1, so a distance spans the records skipped in
                        // between.
                        if (pt1.X != 0 && pt1.Y != 0)
                        {
                            // A timestamp equal to or earlier than t1 gives zero or negative
                            // seconds, and the speed then stays 0 while the distance is still
                            // kept; a record stamped 2 s before the previous one gets speed 0.
                            TimeSpan ts = TIMESTAMP.Subtract(t1);
                            distancia_entre_pt = ts.TotalSeconds;
                            PointsToMark = utmPt.Distance(pt1);
                            // A record later dropped for its recording status has already moved
                            // pt1 and t1 here, so the next distance starts from it.
                            t1 = TIMESTAMP;
                            pt1 = utmPt;
                            if (PointsToMark > 0 && distancia_entre_pt > 0)
                            {
                                velocidade_vehicle_speed = (PointsToMark / distancia_entre_pt) * 3.6;
                            }
                        }
                        else
                        {
                            t1 = TIMESTAMP;
                            pt1 = utmPt;
                        }
                        // Every meter of every section is asked for this record's value, and a
                        // meter with no value for it returns null and adds nothing. The order of
                        // sections and meters decides which meter wins when two share a key.
                        foreach (var item in actualMeters.Keys)
                        {
                            if (_worker.CancellationPending)
                            {
                                _e.Cancel = true;
                                return ExportFromADAPT;
                            }
                            foreach (var met in actualMeters[item])
                            {
                                if (_worker.CancellationPending)
                                {
                                    _e.Cancel = true;
                                    return ExportFromADAPT;
                                }
                                var measurement = pt.GetMeterValue(met);
                                if (measurement != null)
                                {
                                    MeterValue objMeterValue = new MeterValue();
                                    // In DataCollection and Transport operations only the
                                    // dtRecordingStatus and dtTaskControllerStatus meters are
                                    // kept; those status meters still pass through the key mapping
                                    // and work-status handling below.
                                    if ((op.OperationType == OperationTypeEnum.DataCollection | op.OperationType == OperationTypeEnum.Transport) &
                                    (met.Representation.Code != "dtRecordingStatus") & (met.Representation.Code != "dtTaskControllerStatus"))
                                    {
                                        // continue moves on to the next meter, not the next
                                        // record.
                                        continue;
                                    }
                                    // Codes that start with neither "vr" nor "dti" take their key
                                    // from the description. "In Work" descriptions become
                                    // dtRecordingStatus so the work-status handling below finds
                                    // them. Fuel entries keep the description, and everything else
                                    // keeps the code.
                                    if (!(met.Representation.Code.StartsWith("vr", StringComparison.InvariantCultureIgnoreCase) |
                                        met.Representation.Code.StartsWith("dti", StringComparison.InvariantCultureIgnoreCase)))
                                    {
                                        if (met.Representation.Description != null)
                                        {
                                            if (met.Representation.Description.StartsWith("In Work", StringComparison.InvariantCultureIgnoreCase)
                                                | met.Representation.Code == "dtRecordingStatus")
                                            {
                                                objMeterValue.key = "dtRecordingStatus";
                                            }
                                            else if (met.Representation.Description.StartsWith("Fuel", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                objMeterValue.key = met.Representation.Description;
                                            }
                                            else
                                            {
                                                objMeterValue.key = met.Representation.Code;
                                            }
                                        }
                                        else
                                        {
                                            objMeterValue.key = met.Representation.Code;
                                        }
                                    }
                                    else
                                    {
                                        objMeterValue.key = met.Representation.Code;
                                    }
                                    // Enumerated meters keep the enumeration member's value as
                                    // value and its code as unit, both as trimmed invariant
                                    // strings; a measurement that is not an EnumeratedValue gives
                                    // both empty.
                                    if (met is EnumeratedWorkingData)
                                    {
                                        var dataLogEnu = measurement as EnumeratedValue;
                                        objMeterValue.value = (dataLogEnu != null) ? dataLogEnu.Value.Value.ToString(_invariantCulture).Trim() : "";
                                        objMeterValue.unit = (dataLogEnu != null) ? dataLogEnu.Value.Code.ToString(_invariantCulture).Trim() : "";
                                    }
                                    else
                                    {
                                        var dataLogNum = measurement as NumericRepresentationValue;
                                        // A key starting with E is replaced by the user-provided
                                        // unit code, provided that code still has a letter, digit,
                                        // underscore or hyphen after stripping.
                                        if (objMeterValue.key.StartsWith("E", StringComparison.InvariantCultureIgnoreCase) & dataLogNum.UserProvidedUnitOfMeasure.Code != null)
                                        {
                                            if (!string.IsNullOrEmpty(Regex.Replace(dataLogNum.UserProvidedUnitOfMeasure.Code, "[^A-Za-z0-9_-]", "")))
                                            {
                                                objMeterValue.key = dataLogNum.UserProvidedUnitOfMeasure.Code;
                                            }
                                        }
                                        // Scale decides the stored value. Scale 1 keeps the raw
                                        // value, and scale 0 goes through ConverteUnidade (500 in
                                        // g1ha-1 becomes 0.5). For any other scale, codes starting
                                        // with kg or l keep the raw value, and the rest are
                                        // multiplied: 25 at scale 0.1 becomes 2.5.
                                        if (dataLogNum.UserProvidedUnitOfMeasure.Scale == 1)
                                        {
                                            objMeterValue.value = (dataLogNum != null) ? dataLogNum.Value.Value.ToString(_invariantCulture).Trim() : "";
                                        }
                                        else if (dataLogNum.UserProvidedUnitOfMeasure.Scale == 0)
                                        {
                                            ConverteUnidade(dataLogNum.Value.Value, dataLogNum.UserProvidedUnitOfMeasure.Code.Trim(), out double valor, out string unidade);
                                            objMeterValue.value = valor.ToString(_invariantCulture).Trim();
                                        }
                                        else if (dataLogNum.UserProvidedUnitOfMeasure.Code != null)
                                        {
                                            // The prefix test ignores case, and the l test also
                                            // matches lb, so lb codes keep their raw value too.
                                            if (dataLogNum.UserProvidedUnitOfMeasure.Code.StartsWith("kg", StringComparison.InvariantCultureIgnoreCase) |
                                              dataLogNum.UserProvidedUnitOfMeasure.Code.StartsWith("l", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                objMeterValue.value = (dataLogNum != null) ? dataLogNum.Value.Value.ToString(_invariantCulture).Trim() : "";
                                            }
                                            else
                                            {
                                                objMeterValue.value = (dataLogNum != null) ? (dataLogNum.Value.Value * dataLogNum.UserProvidedUnitOfMeasure.Scale).ToString(_invariantCulture).Trim() : "";
                                            }
                                        }
                                        else
                                        {
                                            // Without a user-provided code the kg and l test
                                            // cannot run, so the value is multiplied by the scale.
                                            objMeterValue.value = (dataLogNum != null) ? (dataLogNum.Value.Value * dataLogNum.UserProvidedUnitOfMeasure.Scale).ToString(_invariantCulture).Trim() : "";
                                        }
                                        // The unit prefers the user-provided code, then the
                                        // value's own unit code, then an empty string.
                                        if (dataLogNum != null)
                                        {
                                            if (dataLogNum.UserProvidedUnitOfMeasure.Code != null)
                                            {
                                                objMeterValue.unit = dataLogNum.UserProvidedUnitOfMeasure.Code.ToString().Trim();
                                            }
                                            else if (dataLogNum.Value.UnitOfMeasure.Code != null)
                                            {
                                                objMeterValue.unit = dataLogNum.Value.UnitOfMeasure.Code.ToString().Trim();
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
                                        // With ckbYieldCana checked, the last raw cane yield,
                                        // trash and distance read are kept; parsing with the
                                        // invariant culture matches the invariant formatting used
                                        // above.
                                        if (ckbYieldCana.Checked)
                                        {
                                            if (objMeterValue.key == "vrYieldRawMassCane")
                                            {
                                                YIELD_TOTAL = Convert.ToDouble(objMeterValue.value, _invariantCulture);
                                                // YIELD_UNIT takes the unit of this reading and
                                                // later labels the net-yield entry.
                                                YIELD_UNIT = objMeterValue.unit;
                                            }
                                            else if (objMeterValue.key == "vrHarvestTrash")
                                            {
                                                TRASH_TOTAL = Convert.ToDouble(objMeterValue.value, _invariantCulture);
                                            }
                                            else if (objMeterValue.key == "vrDistanceTraveled")
                                            {
                                                // A non-zero reading here keeps distPR from being 0,
                                                // so the computed distance and speed are not added
                                                // for this record.
                                                distPR = Convert.ToDouble(objMeterValue.value, _invariantCulture);
                                            }
                                        }
                                        // Rate, yield and speed keys are converted to metric
                                        // below. Their actual and target variants are first
                                        // renamed to RATEACTUAL_ATT and RATETARGET_ATT, so mass,
                                        // volume and seed rates share one column per language.
                                        if (objMeterValue.key == "vrAppRateMassActual" || objMeterValue.key == "vrAppRateMassTarget"
                                        || objMeterValue.key == "vrAppRateVolumeActual" || objMeterValue.key == "vrAppRateVolumeTarget"
                                        || objMeterValue.key == "vrAppRateVolumeSetPoint" || objMeterValue.key == "vrSeedRateMassActual"
                                        || objMeterValue.key == "vrSeedRateMassTarget" || objMeterValue.key == "vrSeedRateSeedsActual"
                                        || objMeterValue.key == "vrSeedRateSeedsTarget" || objMeterValue.key == "vrSeedRateSeedsSetPoint"
                                        || objMeterValue.key == "vrAreaProductivity" || objMeterValue.key == "vrMassProductivity"
                                        || objMeterValue.key == "vrYieldWetMassFlow" || objMeterValue.key == "vrYieldMassPerArea"
                                        || objMeterValue.key == "vrYieldWetMassPerArea" || objMeterValue.key == "vrYieldWetMass"
                                        || objMeterValue.key == "vrYieldRawMassCanePerArea" || objMeterValue.key == "vrYieldRawMassCane"
                                        || objMeterValue.key == "vrWheelSpeed" || objMeterValue.key == "vrVehicleSpeed"
                                        || objMeterValue.key == "vrGPSSpeed")
                                        {
                                            // After renaming, the actual and target keys leave
                                            // this block as RATEACTUAL_ATT or RATETARGET_ATT,
                                            // while speed, yield and productivity keys keep their
                                            // names and only their values and units change.
                                            if (objMeterValue.key == "vrAppRateMassActual" || objMeterValue.key == "vrAppRateVolumeActual"
                                            || objMeterValue.key == "vrSeedRateMassActual" || objMeterValue.key == "vrSeedRateSeedsActual")
                                            {
                                                objMeterValue.key = RATEACTUAL_ATT;
                                            }
                                            else if (objMeterValue.key == "vrAppRateMassTarget" || objMeterValue.key == "vrAppRateVolumeTarget"
                                            || objMeterValue.key == "vrAppRateVolumeSetPoint" || objMeterValue.key == "vrSeedRateMassTarget"
                                            || objMeterValue.key == "vrSeedRateSeedsTarget" || objMeterValue.key == "vrSeedRateSeedsSetPoint")
                                            {
                                                objMeterValue.key = RATETARGET_ATT;
                                            }
                                            // en1 comes from the value's own unit code, not from
                                            // the user-provided code used for the stored unit
                                            // above.
                                            string en1 = TeltanoMath.UnitNameFromAdapt(dataLogNum.Value.UnitOfMeasure.Code);
                                            string en2 = en1;
                                            // Each source unit is mapped to its metric target, for
                                            // example lb/ac to kg/ha, m3 to l, and mi/h to km/h.
                                            // Units not listed here leave en2 equal to en1, so
                                            // ConvertUnit is asked for a same-unit conversion.
                                            switch (en1)
                                            {
                                                case "mm3/m2":
                                                case "cm3/m2":
                                                case "l/m2":
                                                case "ml/ha": en2 = "l/ha"; break;

                                                case "mm3":
                                                case "cm3":
                                                case "m3": en2 = "l"; break;

                                                case "mg/m2":
                                                case "g/m2":
                                                case "g/ha":
                                                case "mg/ha":
                                                case "lb/ac":
                                                case "lb/ha": en2 = "kg/ha"; break;

                                                case "mg":
                                                case "g":
                                                case "lb": en2 = "kg"; break;

                                                case "lb/hr": en2 = "kg/hr"; break;

                                                case "mg/s":
                                                case "mg/sec":
                                                case "g/s":
                                                case "g/sec":
                                                case "lb/s":
                                                case "lb/sec": en2 = "kg/s"; break;

                                                case "ac/h":
                                                case "ac/hr": en2 = "ha/hr"; break;

                                                case "seeds/ac": en2 = "seeds/ha"; break;

                                                case "ac": en2 = "ha"; break;

                                                case "m/s":
                                                case "m/sec":
                                                case "meters per second":
                                                case "mi/h":
                                                case "mi/hr": en2 = "km/h"; break;

                                            }
                                            // A value of exactly "0" skips conversion; only its
                                            // unit label changes to en2.
                                            if (objMeterValue.value != "0")
                                            {
                                                // ConvertUnit takes and returns the value as a
                                                // string, and the result is stored without
                                                // reformatting; the unit becomes en2 even when en2
                                                // equals en1. A value in lb/ac comes back as the
                                                // string ConvertUnit returns for kg/ha and is
                                                // labelled kg/ha.
                                                string converted = TeltanoMath.ConvertUnit(objMeterValue.value, en1, en2, null);
                                                objMeterValue.value = converted;
                                                objMeterValue.unit = en2;
                                                if (op.OperationType == OperationTypeEnum.Fertilizing | op.OperationType == OperationTypeEnum.CropProtection)
                                                {
                                                    gravaPonto = false;
                                                }
                                            }
                                            else
                                            {
                                                objMeterValue.unit = en2;
                                            }
                                        }
                                        else if (objMeterValue.key == "0046" || objMeterValue.key == "vrWorkingWidthActual")
                                        {
                                            // The width is converted to metres through
                                            // InternalUom, the same way as the header width, so
                                            // the comparison with impWidth uses one unit.
                                            double largura = dataLogNum.Value.ConvertToUnit(UnitOfMeasureExtensions.ToInternalUom(InternalUom));
                                            // Working-width values can only raise impWidth. Each
                                            // later record therefore reports the largest width
                                            // seen so far, in meters, rather than its own.
                                            if (impWidth < largura)
                                            {
                                                impWidth = largura;
                                            }
                                            // With impWidth still 0, the entry keeps the value and
                                            // unit set above.
                                            if (impWidth > 0)
                                            {
                                                objMeterValue.value = impWidth.ToString(_invariantCulture);
                                                objMeterValue.unit = "m";
                                            }
                                        }
                                    }
                                    // When two meters resolve to the same key for one record, the
                                    // first one read wins and the later ones are discarded.
                                    if (measurements.Find(x => x.key == objMeterValue.key) == null)
                                    {
                                        measurements.Add(objMeterValue);
                                    }
                                }
                            }
                        }
                        // vrWidth is added only once a width is known. A vrWidth read from the
                        // data itself is kept as it is.
                        if (impWidth > 0)
                        {
                            MeterValue meterLarg = measurements.Find(x => x.key == "vrWidth");
                            if (meterLarg == null)
                            {
                                // The added vrWidth holds impWidth, in metres, as an invariant
                                // string.
                                meterLarg = new MeterValue
                                {
                                    key = "vrWidth",
                                    value = impWidth.ToString(_invariantCulture)
                                };
                                measurements.Add(meterLarg);
                            }
                        }
                        if (!ckbWorkStatus.Checked && gravaPonto != false)
                        {
                            _qtPontosImportados -= 1;
                            _qtPontosIgnorados += 1;
                            continue;
                        }
                        else
                        {
                            // A record with no recording status counts as working, with value "1"
                            // and unit 5003. Otherwise the unit follows the value: 5003 for "1"
                            // and 5004 for "0". Later stages, including the work-line builder,
                            // test the unit, not the value.
                            MeterValue meterWS = measurements.Find(x => x.key == "dtRecordingStatus");
                            if (meterWS == null)
                            {
                                meterWS = new MeterValue();
                                meterWS.key = "dtRecordingStatus";
                                meterWS.unit = "5003";
                                meterWS.value = "1";
                                measurements.Add(meterWS);
                            }
                            else
                             if (meterWS.value == "0")
                            {
                                meterWS.unit = "5004";
                            }
                            else
                                if (meterWS.value == "1")
                            {
                                meterWS.unit = "5003";
                            }


                            // Records of an OperationData without product names get an empty
                            // productId and so form a group of their own, exported only when
                            // operacao.PRODUTO is empty.
                            string localProduto = "";
                            if (_LINHAS2.Count > 0)
                            {
                                localProduto = _LINHAS2[0];
                            }
                            // Unless ckbWorkStatus is checked, records whose status unit is 5004
                            // are dropped and counted as ignored instead of imported.
                            if (!ckbWorkStatus.Checked)
                            {
                                MeterValue info = measurements.Find(x => x.key == "dtRecordingStatus");
                                if (info != null)
                                {
                                    if (info.unit == "5004")
                                    {
                                        _qtPontosImportados -= 1;
                                        _qtPontosIgnorados += 1;
                                        continue;
                                    }
                                }
                            }
                            // When the data carries no distance, the computed distance and speed
                            // are added as vrDistanceTraveled in m and vrVehicleSpeed in km/h.
                            // Each is added only if that key is not already present.
                            if (distPR == null || distPR == 0)
                            {
                                // The computed metres are also kept in distPR, so that the
                                // cane-yield step sums the same distance into areaPR.
                                distPR = (PointsToMark);
                                MeterValue distanciaV = measurements.Find(x => x.key == "vrDistanceTraveled");
                                if (distanciaV == null)
                                {
                                    distanciaV = new MeterValue();
                                    distanciaV.key = "vrDistanceTraveled";
                                    distanciaV.unit = "m";
                                    // Invariant formatting writes 12.5 m as '12.5' whatever the
                                    // user's locale.
                                    distanciaV.value = Convert.ToString(distPR, _invariantCulture);
                                    measurements.Add(distanciaV);
                                }
                                // vrVehicleSpeed is added only here, next to the computed
                                // distance; a speed meter read from the data under the same key
                                // keeps its place.
                                MeterValue velocidadeV = measurements.Find(x => x.key == "vrVehicleSpeed");
                                if (velocidadeV == null)
                                {
                                    velocidadeV = new MeterValue();
                                    velocidadeV.key = "vrVehicleSpeed";
                                    velocidadeV.unit = "km/h";
                                    velocidadeV.value = Convert.ToString(velocidade_vehicle_speed, _invariantCulture);
                                    measurements.Add(velocidadeV);
                                }
                            }

                            if (ckbYieldCana.Checked && YIELD_TOTAL != null && TRASH_TOTAL != null)
                            {
                                // Net cane yield removes the trash percentage: 1000 with 8% trash
                                // gives 920. YIELD_TOTAL and TRASH_TOTAL keep the last values
                                // read, so a record lacking them reuses the previous record's
                                // values. yieldPR sums the net yield and areaPR sums the distance.
                                double? rendimento = YIELD_TOTAL - ((TRASH_TOTAL / 100) * YIELD_TOTAL);
                                MeterValue variable = new MeterValue();
                                // The key is the translated label, so the net-yield column name
                                // follows the loaded language.
                                variable.key = I18n.TXT("@Adapt_RENDIMENTO");
                                variable.unit = YIELD_UNIT;
                                variable.value = rendimento.ToString();
                                measurements.Add(variable);
                                // yieldPR and areaPR start at 0 on the first net-yield record and
                                // then add each record's net yield and distance.
                                if (!yieldPR.HasValue)
                                {
                                    yieldPR = 0;
                                }
                                yieldPR += rendimento;
                                if (!areaPR.HasValue)
                                {
                                    areaPR = 0;
                                }
                                areaPR += distPR;
                            }
                            // The record stores the geographic latitude and longitude from the
                            // geometry, not the UTM pair, plus the optional altitude.
                            SpatialValue spatialValue = new SpatialValue
                            {
                                productId = localProduto,
                                latitude = Lat,
                                longitude = Lon,
                                elevation = altitude,
                                atts = measurements,
                                timeStamp = TIMESTAMP
                            };
                            lock (_L)
                            {
                                _L.Add(spatialValue);
                            }
                        }
                        }
                        catch (Exception)
                        {
                            qtPtsInvalidos += 1;
                        }
                    }
                }
                catch (Exception)
                {
                    qtPtsInvalidos += 1;
                }
                // LFINAL grows by one concatenation per OperationData, so records from every
                // OperationData of the operation are merged and grouped together below.
                var temp = _L;
                LFINAL = LFINAL.Concat(temp).ToArray();
            }
            il.ReleaseSpatialData.Invoke();
            // The count is reset here. ToJson and ToSHP_Pontos set it to the number of points they
            // write, so the check below reflects what was actually exported.
            _qtPontosImportados = 0;

            // _impWidth keeps the final width after the call; once positive, impWidth never
            // decreases, so after a working-width meter it holds the largest width seen.
            _impWidth = impWidth;
            // Filtra pontos que ocorreram em mesmo local
            LFINAL = LFINAL.MergeIdenticalPoints();
            // Records are grouped by the first product name of their OperationData. Only the group
            // whose name equals the operation's product is exported.
            var grouped = LFINAL.OrderBy(x => x.productId).GroupBy(x => x.productId).ToArray();
            // With no records at all there are no groups and nothing is exported; since the count
            // was reset above, the empty status follows.
            if (grouped.Length > 0)
            {
                // The group key is compared with operacao.PRODUTO by ordinal equality, so names
                // that differ only in case do not match.
                List<SpatialValue> ptsExport = grouped.First(x => x.Key == operacao.PRODUTO).ToList();
                if (ptsExport.Count > 1)
                {
                    // Only the first record is checked. If its attribute count differs from the
                    // second record's, it is dropped before export.
                    if (ptsExport[0].atts.Count != ptsExport[1].atts.Count)
                    {
                        ptsExport.RemoveAt(0);
                    }
                }

                // Any format other than JSON, including the default SHP, goes to ToSHP_Pontos;
                // ToJson also receives the width and NOME_OPERACAO, while ToSHP_Pontos gets
                // OPERACAO.
                if (Program.outputFormat == "JSON")
                {
                    ToJson(ptsExport.ToArray(), CLIENTE, FAZENDA, TALHAO, operacao.NOME_OPERACAO, operacao.DATA, impWidth);
                }
                else
                {
                    ToSHP_Pontos(ptsExport.ToArray(), CLIENTE, FAZENDA, TALHAO, operacao.OPERACAO, operacao.DATA, true);
                }
            }
            if (_qtPontosImportados > 0)
            {
                // The yield dialog needs ckbYieldCana and at least one net-yield value; an export
                // without them goes straight to the status text.
                if (ckbYieldCana.Checked && yieldPR.HasValue)
                {
                    // The units for this summary come from the first record of the first product
                    // group, not from the exported group.
                    SpatialValue firstValue = grouped.FirstOrDefault()?.FirstOrDefault() ?? default;
                    // A missing vrDistanceTraveled or vrYieldRawMassCane entry gives a null unit,
                    // which falls to the default branches of metres and kilograms; units are
                    // lower-cased first, so 'KG' matches kg.
                    string DISTUNITS = firstValue.atts.Find(x => x.key == "vrDistanceTraveled")?.unit.ToLowerInvariant();
                    string YIELDUNITS = firstValue.atts.Find(x => x.key == "vrYieldRawMassCane")?.unit.ToLowerInvariant();
                    double YIELD = 0;
                    // Yield in g is divided by 1000 and yield in lb by 2.20462 to get kg. Any
                    // other unit is taken as kg. Distance in cm is divided by 100; any other unit
                    // is taken as meters.
                    if (YIELDUNITS == "kg")
                    {
                        YIELD = Convert.ToDouble(yieldPR);
                    }
                    else if (YIELDUNITS == "g")
                    {
                        YIELD = Convert.ToDouble(yieldPR / 1000);
                    }
                    else if (YIELDUNITS == "lb")
                    {
                        YIELD = Convert.ToDouble(yieldPR / 2.20462);
                    }
                    else
                    {
                        YIELD = Convert.ToDouble(yieldPR);
                    }
                    double DISTANCIA = 0;
                    if (DISTUNITS == "m")
                    {
                        DISTANCIA = Convert.ToDouble(areaPR);
                    }
                    else if (DISTUNITS == "cm")
                    {
                        DISTANCIA = Convert.ToDouble(areaPR) / 100;
                    }
                    else
                    {
                        DISTANCIA = Convert.ToDouble(areaPR);
                    }
                    // Area is the summed distance times a fixed 1.5, converted from m² to ha. The
                    // rate is kg per ha divided by 1000. For example, 2000 m gives 0.3 ha, and
                    // 30000 kg over that area gives 100 ton/ha.
                    double AREA = (DISTANCIA * 1.5) / 10000;
                    // With a summed distance of 0, AREA is 0 and ENT becomes infinity or NaN,
                    // since double division does not throw.
                    double ENT = (YIELD / AREA) / 1000;
                    // The dialog shows the figures with N2 in the current culture and asks whether
                    // to write the yield report; only Yes calls Yield2CSV.
                    if (MessageBox.Show(
                        CLIENTE + "  |  " + FAZENDA + "  |  " + TALHAO + "\n" + operacao.NOME_TELA + "\n\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_Distancia") + ": " + DISTANCIA.ToString(@"N2") + " m\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_Area") + ": " + AREA.ToString(@"N2") + " ha\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_Total") + ": " + YIELD.ToString(@"N2") + " kg\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_TonHa") + ": " + ENT.ToString(@"N2") + " ton/ha\n\n" +
                        I18n.TXT("@Adapt_RENDIMENTO_Relatorio") + " " + I18n.TXT("@Adapt_RENDIMENTO") + ".csv?",
                        I18n.TXT("@4048_$029"),
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Question
                        ) == DialogResult.Yes)
                    {
                        // Yield2CSV receives the same kilograms, metres, hectares and ton/ha
                        // figures the dialog showed.
                        Yield2CSV(operacao.OPERACAO, operacao.PRODUTO, YIELD, DISTANCIA, AREA, ENT);
                    }
                }
                // lbStatus is changed through Invoke, so the update runs on the control's thread,
                // and Refresh repaints it at once.
                lbStatus.Invoke(
                    new Action(
                    () =>
                    {
                        lbStatus.Text = string.Format(@"{0,0:N0} de {0,0:N0} " + I18n.TXT("@Adapt_SUCESSO") + "!!",
                            (_qtPontosImportados - qtPtsInvalidos), _qtPontosTotal);
                        lbStatus.Refresh();
                    }
                    ));
                // ExportFromADAPT becomes true only here.
                ExportFromADAPT = true;
            }
            else
            {
                // With nothing counted as exported, lbStatus shows the empty message and false is
                // returned.
                lbStatus.Invoke(
                    new Action(
                    () =>
                    {
                        lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Vazio");
                        lbStatus.Refresh();
                    }
                    ));
            }
            return ExportFromADAPT;
        }

        /// <summary>
        /// The code is split at '1', and the last character of the second part is dropped. For
        /// "g1ha-1" this gives "g" and "ha", so 500 becomes 0.5 "kg/ha". A code without a '1'
        /// leaves unidade1 empty, and the value passes through unchanged. The caller uses only the
        /// value.
        /// </summary>
        private void ConverteUnidade(double valor, string unidade, out double valorCalculado, out string unidadeCalculada)
        {
            // Both outputs start as the inputs, so an unknown prefix returns the value unchanged,
            // with the unit rewritten only when the code was split.
            valorCalculado = valor;
            unidadeCalculada = unidade;
            string unidade1 = string.Empty;
            string unidade2 = string.Empty;
            string[] partes = unidadeCalculada.Split('1');
            // Any code containing '1' splits into two or more parts, and only the first two are
            // used, so for 'g1m-1s-1' the second unit is 'm'.
            if (partes.Length >= 2)
            {
                unidade1 = partes[0];
                unidade2 = partes[1].Substring(0, partes[1].Length - 1);
                // The split code is rewritten with '/' before the prefix switch runs.
                unidadeCalculada = unidade1 + "/" + unidade2;
            }
            // The prefix alone picks the factor: mg divides by 1,000,000, g, ml and mm by 1000,
            // and cm by 100, so 250 in mg1ha-1 becomes 0.00025. Any other prefix, kg or empty
            // included, leaves the value as it is.
            switch (unidade1)
            {
                case "mg":
                    valorCalculado = valor / 1000000;
                    unidade1 = "kg";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
                case "g":
                    valorCalculado = valor / 1000;
                    unidade1 = "kg";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
                // ml becomes L, and mm and cm become m, each keeping the second unit; 30 in cm1s-1
                // gives 0.3 m/s.
                case "ml":
                    valorCalculado = valor / 1000;
                    unidade1 = "L";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
                case "mm":
                    valorCalculado = valor / 1000;
                    unidade1 = "m";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
                case "cm":
                    valorCalculado = valor / 100;
                    unidade1 = "m";
                    unidadeCalculada = unidade1 + "/" + unidade2;
                    break;
            }
        }
    }
}
