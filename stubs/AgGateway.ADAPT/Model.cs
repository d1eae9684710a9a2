// Stand-in for the AgGateway ADAPT application data model (AgGateway.ADAPT.ApplicationDataModel.*),
// which no registry serves: the types and members the callers use, as plain data objects.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading;
using Newtonsoft.Json;
using AgGateway.ADAPT.ApplicationDataModel.Common;
using AgGateway.ADAPT.ApplicationDataModel.Documents;
using AgGateway.ADAPT.ApplicationDataModel.Equipment;
using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
using AgGateway.ADAPT.ApplicationDataModel.Logistics;
using AgGateway.ADAPT.ApplicationDataModel.Products;
using AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers;
using AgGateway.ADAPT.ApplicationDataModel.Representations;
using AgGateway.ADAPT.ApplicationDataModel.Shapes;

namespace AgGateway.ADAPT.ApplicationDataModel.ADM
{
    public class ApplicationDataModel
    {
        public Catalog Catalog { get; set; } = new Catalog();
        public Documents Documents { get; set; } = new Documents();
        public IEnumerable<ReferenceLayer> ReferenceLayers { get; set; } = new List<ReferenceLayer>();
    }

    public class Catalog
    {
        public string Description { get; set; }
        public List<Grower> Growers { get; set; } = new List<Grower>();
        public List<Farm> Farms { get; set; } = new List<Farm>();
        public List<Field> Fields { get; set; } = new List<Field>();
        public List<FieldBoundary> FieldBoundaries { get; set; } = new List<FieldBoundary>();
        public List<GuidanceGroup> GuidanceGroups { get; set; } = new List<GuidanceGroup>();
        public List<GuidancePattern> GuidancePatterns { get; set; } = new List<GuidancePattern>();
        public List<DeviceElementConfiguration> DeviceElementConfigurations { get; set; } = new List<DeviceElementConfiguration>();
        public List<DeviceElement> DeviceElements { get; set; } = new List<DeviceElement>();
        public List<Product> Products { get; set; } = new List<Product>();
        public List<Crop> Crops { get; set; } = new List<Crop>();
    }

    public class Documents
    {
        public IEnumerable<LoggedData.LoggedData> LoggedData { get; set; } = new List<LoggedData.LoggedData>();
        public IEnumerable<Summary> Summaries { get; set; } = new List<Summary>();
    }

    public class Properties : Dictionary<string, string> { }

    public interface IPlugin
    {
        string Name { get; }
        void Initialize(string args = null);
        bool IsDataCardSupported(string dataPath, Properties properties = null);
        IList<ApplicationDataModel> Import(string dataPath, Properties properties = null);
        void Export(ApplicationDataModel dataModel, string exportPath, Properties properties = null);
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Common
{
    public class CompoundIdentifier
    {
        static int _last;
        /// <summary>
        /// Each new identifier takes the next value down from a shared counter that starts at zero,
        /// so the first is -1, then -2, and so on. The decrement is atomic, so threads creating
        /// objects at once never get the same value. In ADAPT, identifiers are made by
        /// CompoundIdentifierFactory, not by a parameterless constructor.
        /// </summary>
        int _referenceId = Interlocked.Decrement(ref _last);
        /// <summary>Unique in the process from construction; a value read back from a file keeps
        /// later new ids below it.</summary>
        public int ReferenceId
        {
            get { return _referenceId; }
            // The loop lowers the counter to one below the value that was set, so a later new id
            // cannot repeat it. If the counter is -2 and -10 is set, the counter becomes -11 and
            // the next new id is -11. A value above the counter, such as 5, leaves the counter as
            // it is. The compare-exchange retries when another thread has changed the counter in
            // between. In ADAPT, ReferenceId has no public setter.
            set { _referenceId = value; int l; while (value <= (l = _last) && Interlocked.CompareExchange(ref _last, value - 1, l) != l) { } }
        }
        public List<UniqueId> UniqueIds { get; set; } = new List<UniqueId>();
    }

    public class UniqueId
    {
        public string Id { get; set; }
        public IdTypeEnum IdType { get; set; }
        public string Source { get; set; }
    }

    public enum IdTypeEnum { Unknown, UUID, String, LongInt, URI }

    public class TimeScope
    {
        public DateContextEnum DateContext { get; set; }
        public DateTime? TimeStamp1 { get; set; }
        public DateTime? TimeStamp2 { get; set; }
    }

    public enum DateContextEnum { Unspecified, ActualStart, ActualEnd, Creation, ProposedStart, ProposedEnd }

    public class ContextItem
    {
        public string Code { get; set; }
        public string Value { get; set; }
    }

    public class UnitOfMeasure
    {
        public string Code { get; set; }
        public UnitOfMeasureDimensionEnum Dimension { get; set; }
        public bool IsReferenceForDimension { get; set; }
        public double Offset { get; set; }
        public double Scale { get; set; }
    }

    public enum UnitOfMeasureDimensionEnum { Unknown, Area, Length, Distance, Mass, Volume, Time, Speed }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Logistics
{
    public class Grower
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Name { get; set; }
    }

    public class Farm
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
        public int? GrowerId { get; set; }
        public List<TimeScope> TimeScopes { get; set; } = new List<TimeScope>();
    }

    public class Field
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
        public int? FarmId { get; set; }
        public int? GrowerId { get; set; }
        public List<TimeScope> TimeScopes { get; set; } = new List<TimeScope>();
        public List<int> GuidanceGroupIds { get; set; } = new List<int>();
        public NumericRepresentationValue Area { get; set; }
        public int? ActiveBoundaryId { get; set; }
    }

    public class GpsSource
    {
        public GpsSourceEnum SourceType { get; set; }
    }

    public enum GpsSourceEnum { Unknown, Teltano, DeereRTK, DeereSF1, DeereSF2, GNSSfix, DGNSSfix, PreciseGNSS, RTKFixedInteger, RTKFloat, Mechanical }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Shapes
{
    public enum ShapeTypeEnum { Point, LineString, LinearRing, Polygon, MultiPoint, MultiLineString, MultiPolygon }

    public abstract class Shape
    {
        [JsonIgnore] public abstract ShapeTypeEnum Type { get; }
        public int Id { get; set; }
    }

    public class Point : Shape
    {
        public override ShapeTypeEnum Type => ShapeTypeEnum.Point;
        public double X { get; set; }
        public double Y { get; set; }
        public double? Z { get; set; }
    }

    public class LinearRing : Shape
    {
        public override ShapeTypeEnum Type => ShapeTypeEnum.LinearRing;
        public List<Point> Points { get; set; } = new List<Point>();
    }

    public class LineString : Shape
    {
        public override ShapeTypeEnum Type => ShapeTypeEnum.LineString;
        public List<Point> Points { get; set; } = new List<Point>();
    }

    public class Polygon : Shape
    {
        public override ShapeTypeEnum Type => ShapeTypeEnum.Polygon;
        public LinearRing ExteriorRing { get; set; }
        public List<LinearRing> InteriorRings { get; set; } = new List<LinearRing>();
        public List<ContextItem> ContextItems { get; set; } = new List<ContextItem>();
    }

    public class MultiPolygon : Shape
    {
        public override ShapeTypeEnum Type => ShapeTypeEnum.MultiPolygon;
        public List<Polygon> Polygons { get; set; } = new List<Polygon>();
    }

    public class MultiPoint : Shape
    {
        public override ShapeTypeEnum Type => ShapeTypeEnum.MultiPoint;
        public List<Point> Points { get; set; } = new List<Point>();
    }

    public class MultiLineString : Shape
    {
        public override ShapeTypeEnum Type => ShapeTypeEnum.MultiLineString;
        public List<LineString> LineStrings { get; set; } = new List<LineString>();
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers
{
    public abstract class ReferenceLayer
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
        public List<int> FieldIds { get; set; } = new List<int>();
        public List<ContextItem> ContextItems { get; set; } = new List<ContextItem>();
        public List<TimeScope> TimeScopes { get; set; } = new List<TimeScope>();
        public Polygon BoundingPolygon { get; set; }
    }

    public class ShapeReferenceLayer : ReferenceLayer
    {
        public List<ShapeLookup> ShapeLookups { get; set; } = new List<ShapeLookup>();
    }

    public class ShapeLookup
    {
        public Shape Shape { get; set; }
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Guidance
{
    public enum GuidancePatternTypeEnum { StraightTrack, APlus, Curve, CenterPivot, Spiral }
    public enum GuidanceExtensionEnum { None, FromA, FromB, FromBothAAndB }
    public enum PropagationDirectionEnum { NoPropagation, BothDirections, LeftOnly, RightOnly }

    public abstract class GuidancePattern
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
        public GpsSource GpsSource { get; set; }
        public GuidancePatternTypeEnum GuidancePatternType { get; set; }
        public GuidanceExtensionEnum Extension { get; set; }
        public PropagationDirectionEnum PropagationDirection { get; set; }
        public int? NumbersOfSwathsLeft { get; set; }
        public int? NumbersOfSwathsRight { get; set; }
        public NumericRepresentationValue SwathWidth { get; set; }
    }

    public class AbLine : GuidancePattern
    {
        public Point A { get; set; }
        public Point B { get; set; }
        public NumericRepresentationValue Heading { get; set; }
        public NumericRepresentationValue EastShiftComponent { get; set; }
        public NumericRepresentationValue NorthShiftComponent { get; set; }
    }

    public class AbCurve : GuidancePattern
    {
        public int NumberOfSegments { get; set; }
        public double? Heading { get; set; }
        public NumericRepresentationValue EastShiftComponent { get; set; }
        public NumericRepresentationValue NorthShiftComponent { get; set; }
        public List<LineString> Shape { get; set; } = new List<LineString>();
    }

    public class PivotGuidancePattern : GuidancePattern
    {
        public Point Center { get; set; }
    }

    public class GuidanceGroup
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
        public List<int> GuidancePatternIds { get; set; } = new List<int>();
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries
{
    public class FieldBoundary
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public int FieldId { get; set; }
        public string Description { get; set; }
        public GpsSource GpsSource { get; set; }
        public string OriginalEpsgCode { get; set; }
        public List<TimeScope> TimeScopes { get; set; } = new List<TimeScope>();
        public MultiPolygon SpatialData { get; set; }
        public List<InteriorBoundaryAttribute> InteriorBoundaryAttributes { get; set; } = new List<InteriorBoundaryAttribute>();
        public IEnumerable<HeadlandBase> Headlands { get; set; } = new List<HeadlandBase>();
    }

    public class InteriorBoundaryAttribute
    {
        public string Description { get; set; }
        public bool IsPassable { get; set; }
        public Shape Shape { get; set; }
    }

    public abstract class HeadlandBase
    {
        public string Description { get; set; }
    }

    public class DrivenHeadland : HeadlandBase
    {
        public MultiPolygon SpatialData { get; set; }
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Representations
{
    public abstract class Representation
    {
        public string Code { get; set; }
        public string Description { get; set; }
    }

    public class NumericRepresentation : Representation { }

    public class EnumeratedRepresentation : Representation { }

    public abstract class RepresentationValue { }

    public class NumericValue
    {
        public NumericValue() { }
        public NumericValue(UnitOfMeasure unitOfMeasure, double value) { UnitOfMeasure = unitOfMeasure; Value = value; }
        public UnitOfMeasure UnitOfMeasure { get; set; }
        public double Value { get; set; }
    }

    public class NumericRepresentationValue : RepresentationValue
    {
        public NumericRepresentationValue() { }
        public NumericRepresentationValue(NumericRepresentation representation, UnitOfMeasure userProvidedUnitOfMeasure, NumericValue value)
        { Representation = representation; UserProvidedUnitOfMeasure = userProvidedUnitOfMeasure; Value = value; }
        public NumericRepresentation Representation { get; set; }
        public UnitOfMeasure UserProvidedUnitOfMeasure { get; set; }
        public NumericValue Value { get; set; }
    }

    public class EnumerationMember
    {
        public string Value { get; set; }
        public int Code { get; set; }
    }

    public class EnumeratedValue : RepresentationValue
    {
        public EnumeratedRepresentation Representation { get; set; }
        public EnumerationMember Value { get; set; }
    }

    public class Attribute
    {
        public string Code { get; set; }
        public string Value { get; set; }
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Documents
{
    public class Summary
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public IEnumerable<StampedMeteredValues> SummaryData { get; set; } = new List<StampedMeteredValues>();
    }

    public class StampedMeteredValues
    {
        public IEnumerable<MeteredValue> Values { get; set; } = new List<MeteredValue>();
    }

    public class MeteredValue
    {
        public int? DeviceConfigurationId { get; set; }
        public RepresentationValue Value { get; set; }
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Prescriptions
{
    public class Prescription
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Equipment
{
    public enum DeviceElementTypeEnum { Machine, Implement, Section, Unit, Bin, Function }

    public class DeviceElement
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public DeviceElementTypeEnum DeviceElementType { get; set; }
        public string Description { get; set; }
        public string SerialNumber { get; set; }
    }

    public class DeviceElementConfiguration
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
        public int DeviceElementId { get; set; }
    }

    public class MachineConfiguration : DeviceElementConfiguration { }

    public class ImplementConfiguration : DeviceElementConfiguration
    {
        public NumericRepresentationValue Width { get; set; }
        public NumericRepresentationValue PhysicalWidth { get; set; }
    }

    public class SectionConfiguration : DeviceElementConfiguration
    {
        public NumericRepresentationValue SectionWidth { get; set; }
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.Products
{
    public enum ProductTypeEnum { Generic, Variety, Fertilizer, Chemical, Mix, Harvest }

    public class Product
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
        public ProductTypeEnum ProductType { get; set; }
    }

    public class CropVarietyProduct : Product
    {
        public int CropId { get; set; }
    }

    public class Crop
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Name { get; set; }
    }
}

namespace AgGateway.ADAPT.ApplicationDataModel.LoggedData
{
    public enum OperationTypeEnum
    {
        Unknown, Fertilizing, SowingAndPlanting, CropProtection, Tillage, Baling, Mowing, Wrapping,
        Harvesting, ForageHarvesting, Transport, Swathing, Irrigation, DataCollection, CenterPivot, Weeds, Rocks
    }

    public class LoggedData
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public string Description { get; set; }
        public int? GrowerId { get; set; }
        public int? FarmId { get; set; }
        public int? FieldId { get; set; }
        public int? SummaryId { get; set; }
        public IEnumerable<OperationData> OperationData { get; set; } = new List<OperationData>();
        [JsonIgnore] public Action ReleaseSpatialData { get; set; } = () => { };
    }

    public class OperationData
    {
        public OperationData()
        {
            GetSpatialRecords = () => SpatialRecords;
            GetDeviceElementUses = depth => DeviceElementUses.Where(u => u.Depth == depth);
        }
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public OperationTypeEnum OperationType { get; set; }
        public IEnumerable<int> ProductIds { get; set; } = new List<int>();
        public int MaxDepth { get; set; }
        [JsonIgnore] public Func<IEnumerable<SpatialRecord>> GetSpatialRecords { get; set; }
        [JsonIgnore] public Func<int, IEnumerable<DeviceElementUse>> GetDeviceElementUses { get; set; }
        /// <summary>What the stand-in plug-ins keep in their files; Export fills them from the delegates.</summary>
        [JsonProperty] internal List<SpatialRecord> SpatialRecords = new List<SpatialRecord>();
        [JsonProperty] internal List<DeviceElementUse> DeviceElementUses = new List<DeviceElementUse>();
    }

    public class SpatialRecord
    {
        public Shape Geometry { get; set; }
        public DateTime Timestamp { get; set; }
        [JsonProperty] Dictionary<int, RepresentationValue> meters = new Dictionary<int, RepresentationValue>();
        public void SetMeterValue(WorkingData workingData, RepresentationValue value) { meters[workingData.Id.ReferenceId] = value; }
        public RepresentationValue GetMeterValue(WorkingData workingData)
        {
            RepresentationValue v;
            return meters.TryGetValue(workingData.Id.ReferenceId, out v) ? v : null;
        }
    }

    public class DeviceElementUse
    {
        public DeviceElementUse() { GetWorkingDatas = () => WorkingDatas; }
        public int DeviceConfigurationId { get; set; }
        public int Depth { get; set; }
        public int Order { get; set; }
        [JsonIgnore] public Func<IEnumerable<WorkingData>> GetWorkingDatas { get; set; }
        [JsonProperty] internal List<WorkingData> WorkingDatas = new List<WorkingData>();
    }

    public abstract class WorkingData
    {
        public CompoundIdentifier Id { get; set; } = new CompoundIdentifier();
        public Representations.Representation Representation { get; set; }
    }

    public class NumericWorkingData : WorkingData
    {
        public UnitOfMeasure UnitOfMeasure { get; set; }
    }

    public class EnumeratedWorkingData : WorkingData { }
}
