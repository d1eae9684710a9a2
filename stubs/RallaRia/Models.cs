// Stand-in for the RallaRia display SDK: card model interfaces and enums (streams, setup, spatial items, logs).
using System;
using System.Collections.Generic;
using RallaRia.RepresentationSystem;
using RallaRia.UnitSystem;
using RallaRia.VALVIDEX.Models.RCD.Enums;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.Models
{
    public interface IRcdStream
    {
        string Alias { get; }
    }

    /// <summary>Reads the stream's data from the card.</summary>
    public interface IImport
    {
        void Import();
    }

    /// <summary>Writes the stream's data to the card.</summary>
    public interface IExport
    {
        void Export();
    }
}

namespace RallaRia.VALVIDEX.Models.RCD.Enums
{
    public enum TargetStreamType { LogStream, Log, Field, FieldBoundary, Flag, SurfaceWater, SprayZoneMap, ControlTrackFlags, ABCurve }
    public enum GeometryType { Point, Line, Polygon }
    public enum FlagType { Point, AB, Dash }
    public enum BoundaryColumnType { Type, AttributeRefEId, ShapeType, Attribute }
    public enum BoundaryType : long { Exterior = 0, Interior = 2, HeadlandExterior = 4, HeadlandInterior = 5 }
}

namespace RallaRia.VALVIDEX.Models.RCD.Setup
{
    public interface IClient { string Name { get; } }
    public interface IFarm { string Name { get; } IClient Client { get; } }
    public interface IField { long ID { get; } string Name { get; } IFarm Farm { get; } }
    public interface IChemical { string Name { get; } }
    public interface IChemicalType { string Name { get; } }

    public interface ISetup
    {
        IList<IClient> Clients { get; }
        IList<IFarm> Farms { get; }
        IList<IField> Fields { get; }
        IList<IChemical> Chemicals { get; }
        IList<IChemicalType> ChemicalTypes { get; }
    }

    public interface ISetupStream : Models.IRcdStream, Models.IImport, Models.IExport
    {
        ISetup Setup { get; }
    }
}

namespace RallaRia.VALVIDEX.Models.RCD.Spatial
{
    /// <summary>Minimum bounding rectangle.</summary>
    public interface IMBR { double North { get; } double South { get; } double East { get; } double West { get; } }
    public interface ISpatialPoint { INumber Latitude { get; } INumber Longitude { get; } }
    public interface IAPoint { double Latitude { get; } double Longitude { get; } }
    public interface IBPoint { double Latitude { get; } double Longitude { get; } }
    public interface ITramLineAttribute { int TrackCount { get; } int TrackInterval { get; } }
    public interface IHeadlandGroup { string Name { get; } double Offset { get; } }
    public interface IFlag { string Name { get; } }
    public interface ICircleTrack { }

    /// <summary>A value column of a boundary layer, read and written at the layer's current shape.</summary>
    public interface IBoundaryColumn { long Value { get; set; } }
    public interface IBoundaryColumns { IBoundaryColumn this[BoundaryColumnType column] { get; } }
    public interface IBoundaryAttribute { long ID { get; } string Name { get; } bool IsPassable { get; } }

    public interface IBoundary
    {
        long FieldID { get; }
        ISpatialShapeLayer ShapeLayer { get; }
        IBoundaryColumns SpatialColumns { get; }
        IList<IBoundaryAttribute> InteriorBoundaryAttributes { get; }
    }

    /// <summary>A guidance item drawn as a point layer relative to a reference point, with a value per point.</summary>
    public interface ISpatialGuidanceItem
    {
        string Name { get; }
        void ImportSpatialLayer();
        ISpatialLayer SpatialLayer { get; }
        ISpatialShapeLayer ShapeLayer { get; set; }
        ISpatialValueDouble Slope { get; set; }
    }

    public interface ICurvedTrackLine : ISpatialGuidanceItem
    {
        ISpatialPoint RefPoint { get; }
    }

    public interface IABCurve : ISpatialGuidanceItem
    {
        long FieldID { get; }
        ISpatialPoint APoint { get; }
        ISpatialPoint BPoint { get; }
        VariableNumber Heading { get; }
        GeometryType GeometryType { get; set; }
        long NumberOfSegments { get; set; }
        ITramLineAttribute TramLineAttribute { get; set; }
    }

    public interface IABLine
    {
        string Name { get; }
        IAPoint APoint { get; }
        IBPoint BPoint { get; }
        VariableNumber Heading { get; }
        INumber EastShiftComponent { get; }
        INumber NorthShiftComponent { get; }
    }

    public interface IFieldStream : Models.IRcdStream, Models.IImport, Models.IExport
    {
        IField Field { get; }
    }

    public interface IFieldImportExportStream : IFieldStream
    {
        IBoundary Boundary { get; set; }
        IList<IABLine> ABLines { get; set; }
        IList<ICurvedTrackLine> CurvedTrackLines { get; set; }
        IList<IHeadlandGroup> HeadlandGroups { get; set; }
        IList<ICircleTrack> CircleTracks { get; }
    }

    public interface IFieldABCurveStream : IFieldStream
    {
        IList<IABCurve> ABCurves { get; set; }
    }

    public interface IFlagSessionLayer
    {
        FlagType FlagType { get; }
        IFlag NamedFlag { get; }
        ISpatialShapeLayer ShapeLayer { get; }
    }

    public interface IFieldFlagStream : IFieldStream
    {
        IList<IFlagSessionLayer> FlagSessionLayers { get; }
    }

    public interface ISurveyData
    {
        ISpatialShapeLayer ShapeLayer { get; }
        DefinedTypeValue SignalType { get; }
        ISpatialValueUomNumber ElevationSpatialValue { get; }
    }

    public interface ISurfaceWaterManagementStream : IFieldStream
    {
        ISurveyData SurveyData { get; }
    }
}

namespace RallaRia.VALVIDEX.Models.RCD.Log
{
    public interface IEnumerationMember { int DomainTag { get; } }
    public interface INavigationType { IEnumerationMember EnumerationMember { get; } }
    public interface INavigationReference
    {
        ISpatialValueUomNumber Latitude { get; }
        ISpatialValueUomNumber Longitude { get; }
        INavigationType NavigationType { get; }
    }
    public interface IElementSpatialColumn { ISpatialValueType Value { get; } }
    public interface IEquipmentElement
    {
        bool IsVRColumn { get; }
        IElementSpatialColumn SpatialColumn { get; }
        IElementSpatialColumn VRSpatialColumn { get; }
        IElementSpatialColumn DTSpatialColumn { get; }
    }
    public interface IMeter
    {
        bool HasRates { get; }
        IEquipmentElement TargetElement { get; }
        IEquipmentElement ControlElement { get; }
        IEquipmentElement MeasuredElement { get; }
        IEquipmentElement MeteredElement { get; }
    }
    public interface ISection
    {
        long ID { get; }
        IEquipmentElement RecordingStateElement { get; }
        INumber Width { get; }
        IList<IMeter> ReferringMeters { get; }
    }
    public interface IEquipmentConfiguration
    {
        IList<ISection> Sections { get; }
        IList<INavigationReference> NavigationReferences { get; }
    }
    public interface ITaskMeasurement { IMeter Meter { get; } }
    public interface IImplementWidth { INumber Distance { get; } }
    public interface IImplementSettings { IImplementWidth Width { get; } }
    public interface IEquipmentDefinition { IImplementSettings ImplementSettings { get; } }
    public interface IImplement { IEquipmentDefinition EquipmentDefinition { get; } }

    /// <summary>Logged points with a value column each, read at the layer's current shape.</summary>
    public interface ILogTaskRegionSpatialShapeLayer : ISpatialShapeLayer
    {
        ISpatialValueUomNumber Latitude { get; }
        ISpatialValueUomNumber Longitude { get; }
        ISpatialValueUomNumber Elevation { get; }
        ISpatialValueUomNumber Heading { get; }
        ISpatialValueUomNumber DeltaDistance { get; }
        ISpatialValueUomNumber GPSAccuracy { get; }
        ISpatialValueUomNumber GPSVerticalAccuracy { get; }
        ISpatialValueDefinedType SignalType { get; }
        DateTime Time { get; }
    }
    public interface ILogTaskRegion
    {
        ILogTaskRegionSpatialShapeLayer SpatialLayer { get; }
        IList<IImplement> Implements { get; }
        IList<ITaskMeasurement> TaskMeasurements { get; }
    }
    public interface IConfigBlock
    {
        ISetup Setup { get; }
        ILogTaskRegion TaskRegion { get; }
        IList<IEquipmentConfiguration> EquipmentConfigurations { get; }
    }
    public interface ILogBlock { IConfigBlock ConfigBlock { get; } }
    public interface ILogStream : Models.IRcdStream, Models.IImport
    {
        void ProcessSpatialLayers();
        IList<ILogBlock> LogBlocks { get; }
    }
}

namespace RallaRia.VALVIDEX.DataModels { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.EICDBDataMap { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Shared { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.ImplementGuidance { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.Interfaces { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.Common { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.Configuration { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.Enterprise { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.InReferenceToPoints { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.Log.MobileSystem { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.Prescription { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.Rcd { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.Setup.Implementation { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.Models.RCD.Spatial.Extensions { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.ModelsImpl.RCD.Blocks { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.ModelsImpl.RCD.Log.Blocks.MobileSystem { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.ModelsImpl.RCD.Setup { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
