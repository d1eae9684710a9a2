// Stand-in for the RallaRia display SDK: log streams (logged operations) and surface-water-management streams
// (surveys) of a card. The real formats are not to be had: the stand-in keeps each stream as a JSON file of its own
// layout in the card's data folder, Log\<name>.json and SurfaceWater\<name>.json (see LogStream and SurveyStream).
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using RallaRia.RepresentationSystem;
using RallaRia.UnitSystem;
using RallaRia.VALVIDEX.Models.RCD.Log;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.ModelsImpl.Card
{
    /// <summary>A stream of one field of the card's setup (FieldID), whose alias is client/farm/field/field id.</summary>
    public abstract class FieldRecordStream : StreamBase
    {
        public long FieldID { get; set; }
        [JsonIgnore] public IField Field => CardSetup?.Fields.FirstOrDefault(f => f.ID == FieldID);

        public override void Import()
        {
            base.Import();
            IField field = Field;
            if (field != null) Alias = field.Farm.Client.Name + "/" + field.Farm.Name + "/" + field.Name + "/" + field.ID;
        }
    }

    /// <summary>
    /// A logged operation: Log\&lt;name&gt;.json holds FieldID and LogBlocks, each a ConfigBlock (chemicals, implements,
    /// equipment elements, meters, equipment configurations) and the Records logged under it. Import reads the file;
    /// ProcessSpatialLayers makes each block's task region layer from its records.
    /// </summary>
    public class LogStream : FieldRecordStream, ILogStream
    {
        public List<LogBlock> LogBlocks { get; set; } = new List<LogBlock>();

        IList<ILogBlock> ILogStream.LogBlocks => LogBlocks.Cast<ILogBlock>().ToList();

        public override void Import()
        {
            base.Import();
            foreach (LogBlock block in LogBlocks) block.ConfigBlock.Link(CardSetup);
        }

        public void ProcessSpatialLayers()
        {
            foreach (LogBlock block in LogBlocks) block.ConfigBlock.Region.Layer = new LogTaskRegionLayer(block.Records);
        }
    }

    public class LogBlock : ILogBlock
    {
        public ConfigBlock ConfigBlock { get; set; } = new ConfigBlock();
        public List<LogRecord> Records { get; set; } = new List<LogRecord>();

        IConfigBlock ILogBlock.ConfigBlock => ConfigBlock;
    }

    /// <summary>
    /// One logged position: time, position (degrees), elevation (m), heading (degrees), distance from the last record,
    /// GPS accuracies (m), signal type, and the value of each equipment element and navigation position by name.
    /// </summary>
    public class LogRecord
    {
        public DateTime Time { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public double Elevation { get; set; }
        public double Heading { get; set; }
        public double DeltaDistance { get; set; }
        public double GPSAccuracy { get; set; }
        public double GPSVerticalAccuracy { get; set; }
        public DefinedTypeValue SignalType { get; set; }
        public Dictionary<string, double> Values { get; set; } = new Dictionary<string, double>();
    }

    /// <summary>The configuration a block was logged with; meters, sections and navigation references name its elements and meters.</summary>
    public class ConfigBlock : IConfigBlock
    {
        public List<Chemical> Chemicals { get; set; } = new List<Chemical>();
        public List<ChemicalType> ChemicalTypes { get; set; } = new List<ChemicalType>();
        public List<Implement> Implements { get; set; } = new List<Implement>();
        public List<EquipmentElement> Elements { get; set; } = new List<EquipmentElement>();
        public List<Meter> Meters { get; set; } = new List<Meter>();
        /// <summary>Names of the meters measured over the task region.</summary>
        public List<string> TaskMeasurements { get; set; } = new List<string>();
        public List<EquipmentConfiguration> EquipmentConfigurations { get; set; } = new List<EquipmentConfiguration>();

        [JsonIgnore] internal LogTaskRegion Region { get; private set; }
        ISetup _cardSetup;

        /// <summary>Ties the block's items to it (after reading).</summary>
        internal void Link(ISetup cardSetup)
        {
            _cardSetup = cardSetup;
            Region = new LogTaskRegion(this);
            foreach (EquipmentElement e in Elements) e.Config = this;
            foreach (Meter m in Meters) m.Config = this;
            foreach (EquipmentConfiguration c in EquipmentConfigurations)
            {
                foreach (Section s in c.Sections) s.Config = this;
                foreach (NavigationReference n in c.NavigationReferences) n.Config = this;
            }
        }

        /// <summary>The block's task region layer; made by the stream's ProcessSpatialLayers.</summary>
        internal LogTaskRegionLayer Layer => Region.Layer ?? throw new InvalidOperationException("The log's spatial layers are not processed");

        internal EquipmentElement Element(string name) => name == null ? null : Elements.First(e => e.Name == name);
        internal Meter Meter(string name) => Meters.First(m => m.Name == name);

        /// <summary>The card's clients, farms and fields with the chemicals of the block.</summary>
        ISetup IConfigBlock.Setup => new SetupData
        {
            Clients = _cardSetup?.Clients ?? new List<IClient>(),
            Farms = _cardSetup?.Farms ?? new List<IFarm>(),
            Fields = _cardSetup?.Fields ?? new List<IField>(),
            Chemicals = Chemicals.Cast<IChemical>().ToList(),
            ChemicalTypes = ChemicalTypes.Cast<IChemicalType>().ToList(),
        };
        ILogTaskRegion IConfigBlock.TaskRegion => Region;
        IList<IEquipmentConfiguration> IConfigBlock.EquipmentConfigurations => EquipmentConfigurations.Cast<IEquipmentConfiguration>().ToList();
    }

    public class Chemical : IChemical { public string Name { get; set; } }
    public class ChemicalType : IChemicalType { public string Name { get; set; } }

    /// <summary>An implement of the block with its working width (m).</summary>
    public class Implement : IImplement, IEquipmentDefinition, IImplementSettings, IImplementWidth
    {
        public double Width { get; set; }

        IEquipmentDefinition IImplement.EquipmentDefinition => this;
        IImplementSettings IEquipmentDefinition.ImplementSettings => this;
        IImplementWidth IImplementSettings.Width => this;
        INumber IImplementWidth.Distance => new BaseNumber(Width, Units.Metre);
    }

    public class LogTaskRegion : ILogTaskRegion
    {
        readonly ConfigBlock _config;
        internal LogTaskRegion(ConfigBlock config) { _config = config; }

        internal LogTaskRegionLayer Layer { get; set; }

        public ILogTaskRegionSpatialShapeLayer SpatialLayer => Layer;
        public IList<IImplement> Implements => _config.Implements.Cast<IImplement>().ToList();
        public IList<ITaskMeasurement> TaskMeasurements => _config.TaskMeasurements.Select(n => (ITaskMeasurement)new TaskMeasurement(_config.Meter(n))).ToList();
    }

    class TaskMeasurement : ITaskMeasurement
    {
        public TaskMeasurement(IMeter meter) { Meter = meter; }
        public IMeter Meter { get; }
    }

    /// <summary>
    /// An element of the equipment whose value each record holds under its name: a number in Unit (a rate, VR column)
    /// or, without a unit, the index of a member of a defined type (Domain, Members).
    /// </summary>
    public class EquipmentElement : IEquipmentElement, IElementSpatialColumn
    {
        public string Name { get; set; }
        public UnitOfMeasure Unit { get; set; }
        public int Representation { get; set; }
        public int Domain { get; set; }
        public List<string> Members { get; set; } = new List<string>();
        [JsonIgnore] internal ConfigBlock Config { get; set; }

        [JsonIgnore] public bool IsVRColumn => Unit != null;
        [JsonIgnore] public IElementSpatialColumn SpatialColumn => this;
        [JsonIgnore] public IElementSpatialColumn VRSpatialColumn => IsVRColumn ? this : null;
        [JsonIgnore] public IElementSpatialColumn DTSpatialColumn => IsVRColumn ? null : this;

        /// <summary>The element's value at the current shape of the block's task region layer.</summary>
        [JsonIgnore]
        public ISpatialValueType Value
        {
            get
            {
                double v = Config.Layer.Column(Name).Value;
                if (IsVRColumn)
                    return new ElementValue(new VariableNumber(new VariableRepresentation(Representation, Unit.UnitType), new BaseNumber(v, Unit)), null);
                int member = double.IsNaN(v) ? -1 : (int)v;
                return new ElementValue(null, member < 0 ? null : new DefinedTypeValue(Domain, member, member < Members.Count ? Members[member] : null));
            }
        }
    }

    /// <summary>A value of an element: a number with its representation, or a defined-type value.</summary>
    class ElementValue : ISpatialValueType, ISpatialValueRepresentationNumber, ISpatialValueDefinedType
    {
        readonly VariableNumber _number;
        readonly DefinedTypeValue _type;
        public ElementValue(VariableNumber number, DefinedTypeValue type) { _number = number; _type = type; }

        public IValueType ValueType => (IValueType)_number ?? _type;
        public Representation Representation => _number?.Representation;
        VariableNumber ISpatialValueRepresentationNumber.Value => _number;
        DefinedTypeValue ISpatialValueDefinedType.Value => _type;
    }

    /// <summary>A number of a value column, read at the layer's current shape.</summary>
    class UomValue : ISpatialValueUomNumber, ISpatialValueType
    {
        public UomValue(INumber number) { Number = number; }
        public INumber Number { get; }
        public INumber Value => Number;
        public IValueType ValueType => Number;
    }

    /// <summary>A meter and the elements (by name) that hold its target, control, measured and metered values.</summary>
    public class Meter : IMeter
    {
        public string Name { get; set; }
        public bool HasRates { get; set; }
        public string TargetElement { get; set; }
        public string ControlElement { get; set; }
        public string MeasuredElement { get; set; }
        public string MeteredElement { get; set; }
        [JsonIgnore] internal ConfigBlock Config { get; set; }

        IEquipmentElement IMeter.TargetElement => Config.Element(TargetElement);
        IEquipmentElement IMeter.ControlElement => Config.Element(ControlElement);
        IEquipmentElement IMeter.MeasuredElement => Config.Element(MeasuredElement);
        IEquipmentElement IMeter.MeteredElement => Config.Element(MeteredElement);
    }

    public class EquipmentConfiguration : IEquipmentConfiguration
    {
        public List<Section> Sections { get; set; } = new List<Section>();
        public List<NavigationReference> NavigationReferences { get; set; } = new List<NavigationReference>();

        IList<ISection> IEquipmentConfiguration.Sections => Sections.Cast<ISection>().ToList();
        IList<INavigationReference> IEquipmentConfiguration.NavigationReferences => NavigationReferences.Cast<INavigationReference>().ToList();
    }

    /// <summary>A section of the implement: its width (m), the element recording its state and the meters (by name) it refers to.</summary>
    public class Section : ISection
    {
        public long ID { get; set; }
        public double Width { get; set; }
        public string RecordingStateElement { get; set; }
        public List<string> ReferringMeters { get; set; } = new List<string>();
        [JsonIgnore] internal ConfigBlock Config { get; set; }

        INumber ISection.Width => new BaseNumber(Width, Units.Metre);
        IEquipmentElement ISection.RecordingStateElement => Config.Element(RecordingStateElement);
        IList<IMeter> ISection.ReferringMeters => ReferringMeters.Select(Config.Meter).Cast<IMeter>().ToList();
    }

    /// <summary>A position source (its type by domain tag) whose latitude and longitude (degrees) each record holds under the names given.</summary>
    public class NavigationReference : INavigationReference, INavigationType, IEnumerationMember
    {
        public int DomainTag { get; set; }
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        [JsonIgnore] internal ConfigBlock Config { get; set; }

        ISpatialValueUomNumber INavigationReference.Latitude => Config.Layer.Number(Latitude, Units.Degree);
        ISpatialValueUomNumber INavigationReference.Longitude => Config.Layer.Number(Longitude, Units.Degree);
        INavigationType INavigationReference.NavigationType => this;
        IEnumerationMember INavigationType.EnumerationMember => this;
    }

    /// <summary>
    /// The task region of a log block as a point layer: a shape a record (X longitude, Y latitude), the record's values
    /// as columns read at the layer's current shape.
    /// </summary>
    public class LogTaskRegionLayer : DefPointShapeLayer, ILogTaskRegionSpatialShapeLayer
    {
        readonly List<DateTime> _times = new List<DateTime>();
        readonly List<DefinedTypeValue> _signals = new List<DefinedTypeValue>();

        internal LogTaskRegionLayer(IEnumerable<LogRecord> records) : base(Units.Degree, Units.Degree)
        {
            foreach (LogRecord r in records)
            {
                NewShape().NewPart().NewPoint().SetXY(r.Longitude, r.Latitude);
                Column("Latitude").Value = r.Latitude;
                Column("Longitude").Value = r.Longitude;
                Column("Elevation").Value = r.Elevation;
                Column("Heading").Value = r.Heading;
                Column("DeltaDistance").Value = r.DeltaDistance;
                Column("GPSAccuracy").Value = r.GPSAccuracy;
                Column("GPSVerticalAccuracy").Value = r.GPSVerticalAccuracy;
                foreach (KeyValuePair<string, double> value in r.Values) Column(value.Key).Value = value.Value;
                _times.Add(r.Time);
                _signals.Add(r.SignalType);
            }
            ResetShapeCursor();
        }

        internal ISpatialValueUomNumber Number(string column, UnitOfMeasure unit) => new UomValue(new BaseNumber(Column(column).Value, unit));

        public ISpatialValueUomNumber Latitude => Number("Latitude", Units.Degree);
        public ISpatialValueUomNumber Longitude => Number("Longitude", Units.Degree);
        public ISpatialValueUomNumber Elevation => Number("Elevation", Units.Metre);
        public ISpatialValueUomNumber Heading => Number("Heading", Units.Degree);
        public ISpatialValueUomNumber DeltaDistance => Number("DeltaDistance", Units.Metre);
        public ISpatialValueUomNumber GPSAccuracy => Number("GPSAccuracy", Units.Metre);
        public ISpatialValueUomNumber GPSVerticalAccuracy => Number("GPSVerticalAccuracy", Units.Metre);
        public ISpatialValueDefinedType SignalType => new ElementValue(null, _signals[CurrentIndex]);
        public DateTime Time => _times[CurrentIndex];
    }

    /// <summary>
    /// A water-management survey: SurfaceWater\&lt;name&gt;.json holds FieldID, the SignalType it was surveyed with and
    /// the surveyed Points. Import reads the file and makes the survey's point layer.
    /// </summary>
    public class SurveyStream : FieldRecordStream, ISurfaceWaterManagementStream
    {
        public DefinedTypeValue SignalType { get; set; }
        public List<SurveyPoint> Points { get; set; } = new List<SurveyPoint>();
        [JsonIgnore] public ISurveyData SurveyData { get; private set; }

        public override void Import()
        {
            base.Import();
            SurveyData = new SurveyData(Points, SignalType);
        }
    }

    /// <summary>A surveyed point: latitude, longitude (degrees) and elevation (m).</summary>
    public class SurveyPoint
    {
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public double Elevation { get; set; }
    }

    /// <summary>The surveyed points as a point layer (X longitude, Y latitude), the elevation read at its current shape.</summary>
    public class SurveyData : ISurveyData
    {
        readonly DefPointShapeLayer _layer = new DefPointShapeLayer(Units.Degree, Units.Degree);

        internal SurveyData(IEnumerable<SurveyPoint> points, DefinedTypeValue signalType)
        {
            SignalType = signalType;
            foreach (SurveyPoint p in points)
            {
                _layer.NewShape().NewPart().NewPoint().SetXY(p.Longitude, p.Latitude);
                _layer.Column("Elevation").Value = p.Elevation;
            }
            _layer.ResetShapeCursor();
        }

        public ISpatialShapeLayer ShapeLayer => _layer;
        public DefinedTypeValue SignalType { get; }
        public ISpatialValueUomNumber ElevationSpatialValue => new UomValue(new BaseNumber(_layer.Column("Elevation").Value, Units.Metre));
    }

    static class Units
    {
        internal static readonly UnitOfMeasure Degree = UnitSystemManager.Instance.UnitOfMeasures["arcdeg"];
        internal static readonly UnitOfMeasure Metre = UnitSystemManager.Instance.UnitOfMeasures["m"];
    }
}
