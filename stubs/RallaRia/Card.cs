// Stand-in for the RallaRia display SDK: card factories, card model and stream implementations.
// The real card formats are not to be had: the stand-in keeps each stream as a JSON file of its own layout
// in the card's data folder (<card>\GS3_2630\<profile>\RCD\VALVIDEX, <card>\GS2_1800\<profile>\RCD, <card>\RCD).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using RallaRia.RepresentationSystem;
using RallaRia.UnitSystem;
using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.Enums;
using RallaRia.VALVIDEX.Models.RCD.Log;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.VALVIDEX.ModelsImpl.Card;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.Models.RCD
{
    /// <summary>The streams found in a card's data folder.</summary>
    public class RcdCardModel
    {
        internal RcdCardModel(string dataFolder)
        {
            SetupStream setup = new SetupStream { File = Path.Combine(dataFolder, CardFiles.Setup) };
            if (System.IO.File.Exists(setup.File)) setup.Import();
            SetupStream = setup;
            FieldImportExportStreams = CardFiles.Load<FieldImportExportStream, IFieldImportExportStream>(dataFolder, CardFiles.Field);
            FieldABCurveStreams = CardFiles.Load<FieldABCurveStream, IFieldABCurveStream>(dataFolder, CardFiles.ABCurve);
            FieldFlagStreams = CardFiles.Load<FieldFlagStream, IFieldFlagStream>(dataFolder, CardFiles.Flag);
            LogStreams = CardFiles.Load<LogStream, ILogStream>(dataFolder, CardFiles.Log, setup.Setup);
            SurfaceWaterManagementStreams = CardFiles.Load<SurveyStream, ISurfaceWaterManagementStream>(dataFolder, CardFiles.SurfaceWater, setup.Setup);
        }

        public ISetupStream SetupStream { get; }
        public IList<IFieldImportExportStream> FieldImportExportStreams { get; }
        public IList<IFieldABCurveStream> FieldABCurveStreams { get; }
        public IList<IFieldFlagStream> FieldFlagStreams { get; }
        /// <summary>Logged operations (Log.cs).</summary>
        public IList<ILogStream> LogStreams { get; }
        /// <summary>Water-management surveys (Log.cs).</summary>
        public IList<ISurfaceWaterManagementStream> SurfaceWaterManagementStreams { get; }

        public IList<IRcdStream> GetStreams(TargetStreamType type)
        {
            switch (type)
            {
                case TargetStreamType.Field:
                case TargetStreamType.FieldBoundary:
                case TargetStreamType.ControlTrackFlags:
                    return FieldImportExportStreams.Cast<IRcdStream>().ToList();
                case TargetStreamType.ABCurve: return FieldABCurveStreams.Cast<IRcdStream>().ToList();
                case TargetStreamType.Flag: return FieldFlagStreams.Cast<IRcdStream>().ToList();
                case TargetStreamType.LogStream:
                case TargetStreamType.Log: return LogStreams.Cast<IRcdStream>().ToList();
                default: return SurfaceWaterManagementStreams.Cast<IRcdStream>().ToList();
            }
        }
    }
}

namespace RallaRia.VALVIDEX.ModelsImpl
{
    /// <summary>Dynamics of the logging equipment; the one caller makes it and reads nothing back.</summary>
    public class EquipmentDynamicsInfo
    {
        public EquipmentDynamicsInfo(bool hasPoints, bool usesVariableRate, int maxPoints, int maxBlocks, double minSpeed, double maxSpeed) { }
    }
}

namespace RallaRia.VALVIDEX.ModelsImpl.Factories
{
    /// <summary>
    /// Opens a card of one display kind at a path (the card root, or the display folder itself) and makes its
    /// model and the items written to it.
    /// </summary>
    public abstract class RcdModelFactory
    {
        readonly string _displayFolder;
        readonly string[] _dataPath;

        protected RcdModelFactory(string path, Guid hostId, bool writable, string displayFolder, params string[] dataPath)
        {
            _displayFolder = displayFolder;
            _dataPath = dataPath;
            Writable = writable;
            string p = path.Replace('\\', Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar);
            DisplayPath = Path.GetFileName(p) == displayFolder ? p : Path.Combine(p, displayFolder);
        }

        public bool Writable { get; }
        /// <summary>The display folder of the card (…\GS3_2630, …\GS2_1800 or …\RCD).</summary>
        public string DisplayPath { get; }
        public string Profile { get; private set; }

        /// <summary>Folder holding the streams: DisplayPath[\profile]\data path.</summary>
        public string DataFolder
        {
            get
            {
                string folder = Profile == null ? DisplayPath : Path.Combine(DisplayPath, Profile.Replace('\\', Path.DirectorySeparatorChar));
                foreach (string part in _dataPath) folder = Path.Combine(folder, part);
                return folder;
            }
        }

        public void SelectProfile(string profile) { Profile = profile; }

        public void CreateProfile(string profile)
        {
            Profile = profile;
            if (Writable) Directory.CreateDirectory(DataFolder);
        }

        public RcdCardModel CreateCardModel() => new RcdCardModel(DataFolder);

        public IClient CreateClient(string name) => new Client { Name = name };
        public IFarm CreateFarm(string name, IClient client) => new Farm { Name = name, Client = client };
        public IField CreateField(string name, IFarm farm) => new Field { Name = name, Farm = farm, ID = (long)(uint)Guid.NewGuid().GetHashCode() };

        public IFieldImportExportStream CreateFieldImportExportStream(IField field) => CardFiles.New(new FieldImportExportStream(), DataFolder, CardFiles.Field, field);
        public IFieldABCurveStream CreateFieldABCurveStream(IField field) => CardFiles.New(new FieldABCurveStream(), DataFolder, CardFiles.ABCurve, field);
        public IFieldFlagStream CreateFieldFlagStream(IField field) => CardFiles.New(new FieldFlagStream(), DataFolder, CardFiles.Flag, field);

        public IMBR CreateMBR(double north, double south, double east, double west) => new MBR { North = north, South = south, East = east, West = west };
        public ISpatialPoint CreateSpatialPoint(double longitude, double latitude) => new SpatialPoint { Longitude = Degrees(longitude), Latitude = Degrees(latitude) };
        public IAPoint CreateAPoint(double longitude, double latitude) => new GuidancePoint { Longitude = longitude, Latitude = latitude };
        public IBPoint CreateBPoint(double longitude, double latitude) => new GuidancePoint { Longitude = longitude, Latitude = latitude };

        public ICurvedTrackLine CreateCurvedTrackLine(IMBR mbr, ISpatialPoint refPoint, VariableNumber northing, VariableNumber easting, string name)
            => new CurvedTrackLine { MBR = mbr, RefPoint = refPoint, Northing = northing, Easting = easting, Name = name };

        public IABCurve CreateABCurve(string name, ISpatialPoint a, ISpatialPoint b, IMBR mbr, VariableNumber heading, VariableNumber northing, VariableNumber easting)
            => new ABCurve { Name = name, APoint = a, BPoint = b, MBR = mbr, Heading = heading, Northing = northing, Easting = easting };

        public ITramLineAttribute CreateTramLineAttribute(int trackCount, int trackInterval) => new TramLineAttribute { TrackCount = trackCount, TrackInterval = trackInterval };

        public IABLine CreateABLine(string name, IAPoint a, IBPoint b, DefinedTypeValue lineType, VariableNumber heading, VariableNumber northing, VariableNumber easting)
            => new ABLine { Name = name, APoint = a, BPoint = b, LineType = lineType, Heading = heading, NorthShiftComponent = northing, EastShiftComponent = easting };

        public IFlag CreateFlag(string name) => new Flag { Name = name };

        /// <summary>A flag session with an empty point layer (X longitude, Y latitude) to fill.</summary>
        public IFlagSessionLayer CreateFlagSessionLayer(IFlag flag, FlagType type)
            => new FlagSessionLayer { NamedFlag = flag, FlagType = type, ShapeLayer = new DefPointShapeLayer(Degree, Degree) };

        public IHeadlandGroup CreateHeadlandGroup(string name, double offset) => new HeadlandGroup { Name = name, Offset = offset };

        /// <summary>A boundary with an empty polygon layer (X longitude, Y latitude) to fill.</summary>
        public IBoundary CreateBoundary(IField field, IMBR mbr)
            => new Boundary { FieldID = field.ID, MBR = mbr, ShapeLayer = new DefPolygonShapeLayer(Degree, Degree) };

        public IBoundaryAttribute CreateBoundaryAttribute(long id, string name, bool isPassable) => new BoundaryAttribute { ID = id, Name = name, IsPassable = isPassable };

        static readonly UnitOfMeasure Degree = UnitSystemManager.Instance.UnitOfMeasures["arcdeg"];
        static BaseNumber Degrees(double v) => new BaseNumber(v, Degree);
    }

    /// <summary>GreenStar 3 (2630) card: &lt;card&gt;\GS3_2630\&lt;profile&gt;\RCD\VALVIDEX.</summary>
    public class GS3ModelFactory : RcdModelFactory
    {
        GS3ModelFactory(string path, Guid hostId, bool writable) : base(path, hostId, writable, "GS3_2630", "RCD", "VALVIDEX") { }
        public static GS3ModelFactory Create(string path, Guid hostId) => new GS3ModelFactory(path, hostId, false);
        public static GS3ModelFactory Create(string path, Guid hostId, bool writable) => new GS3ModelFactory(path, hostId, writable);
        public static GS3ModelFactory Create(string path, Guid hostId, bool writable, bool compressed) => new GS3ModelFactory(path, hostId, writable);
    }

    /// <summary>GreenStar 2 (1800) card: &lt;card&gt;\GS2_1800\&lt;profile&gt;\RCD.</summary>
    public class GS3BModelFactory : RcdModelFactory
    {
        GS3BModelFactory(string path, Guid hostId, bool writable) : base(path, hostId, writable, "GS2_1800", "RCD") { }
        public static GS3BModelFactory Create(string path, Guid hostId, bool writable, bool compressed) => new GS3BModelFactory(path, hostId, writable);
    }

    /// <summary>GreenStar 2 card (no profiles): &lt;card&gt;\RCD.</summary>
    public class GS2ModelFactory : RcdModelFactory
    {
        GS2ModelFactory(string path, Guid hostId, bool writable) : base(path, hostId, writable, "RCD") { }
        public static GS2ModelFactory Create(string path, Guid hostId) => new GS2ModelFactory(path, hostId, false);
        public static GS2ModelFactory Create(string path, Guid hostId, bool writable) => new GS2ModelFactory(path, hostId, writable);
        public static GS2ModelFactory Create(string path, Guid hostId, bool writable, bool compressed) => new GS2ModelFactory(path, hostId, writable);
    }

    /// <summary>Command center display card, laid out as a GreenStar 3 card.</summary>
    public class CommandCenterModelFactory : RcdModelFactory
    {
        CommandCenterModelFactory(string path, Guid hostId, bool writable) : base(path, hostId, writable, "GS3_2630", "RCD", "VALVIDEX") { }
        public static CommandCenterModelFactory Create(string path, Guid hostId, bool writable) => new CommandCenterModelFactory(path, hostId, writable);
        public static CommandCenterModelFactory Create(string path, Guid hostId, bool writable, bool compressed) => new CommandCenterModelFactory(path, hostId, writable);
    }
}

namespace RallaRia.VALVIDEX.ModelsImpl.Card
{
    /// <summary>The stand-in's file layout: Setup.json and one JSON file a stream in Field\, ABCurve\, Flag\, Log\, SurfaceWater\.</summary>
    static class CardFiles
    {
        internal const string Setup = "Setup.json", Field = "Field", ABCurve = "ABCurve", Flag = "Flag", Log = "Log", SurfaceWater = "SurfaceWater";

        internal static readonly JsonSerializerSettings Settings = new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.Auto,
            PreserveReferencesHandling = PreserveReferencesHandling.Objects,
            ObjectCreationHandling = ObjectCreationHandling.Replace,
            Formatting = Formatting.Indented,
        };

        internal static IList<I> Load<T, I>(string dataFolder, string kind, ISetup setup = null) where T : StreamBase, I, new()
        {
            List<I> list = new List<I>();
            string folder = Path.Combine(dataFolder, kind);
            if (!Directory.Exists(folder)) return list;
            foreach (string file in Directory.GetFiles(folder, "*.json").OrderBy(f => f, StringComparer.Ordinal))
            {
                T stream = new T { File = file, CardSetup = setup };
                stream.Import();
                list.Add(stream);
            }
            return list;
        }

        internal static T New<T>(T stream, string dataFolder, string kind, IField field) where T : FieldStreamBase
        {
            stream.Field = field;
            stream.File = Path.Combine(dataFolder, kind, field.ID + ".json");
            return stream;
        }
    }

    public abstract class StreamBase : IRcdStream, IImport, IExport
    {
        [JsonIgnore] internal string File { get; set; }
        /// <summary>The setup of the card the stream was found on.</summary>
        [JsonIgnore] internal ISetup CardSetup { get; set; }
        public string Alias { get; set; }

        public virtual void Import() => JsonConvert.PopulateObject(System.IO.File.ReadAllText(File), this, CardFiles.Settings);

        public virtual void Export()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(File));
            System.IO.File.WriteAllText(File, JsonConvert.SerializeObject(this, CardFiles.Settings));
        }
    }

    public abstract class FieldStreamBase : StreamBase, IFieldStream
    {
        public IField Field { get; set; }

        /// <summary>Streams of one field share the alias client/farm/field/field id.</summary>
        public override void Export()
        {
            Alias = Field.Farm.Client.Name + "/" + Field.Farm.Name + "/" + Field.Name + "/" + Field.ID;
            base.Export();
        }
    }

    public class FieldImportExportStream : FieldStreamBase, IFieldImportExportStream
    {
        public IBoundary Boundary { get; set; }
        public IList<IABLine> ABLines { get; set; } = new List<IABLine>();
        public IList<ICurvedTrackLine> CurvedTrackLines { get; set; } = new List<ICurvedTrackLine>();
        public IList<IHeadlandGroup> HeadlandGroups { get; set; } = new List<IHeadlandGroup>();
        public IList<ICircleTrack> CircleTracks { get; set; } = new List<ICircleTrack>();
    }

    public class FieldABCurveStream : FieldStreamBase, IFieldABCurveStream
    {
        public IList<IABCurve> ABCurves { get; set; } = new List<IABCurve>();

        public override void Export()
        {
            foreach (ABCurve curve in ABCurves) curve.FieldID = Field.ID;
            base.Export();
        }
    }

    public class FieldFlagStream : FieldStreamBase, IFieldFlagStream
    {
        public IList<IFlagSessionLayer> FlagSessionLayers { get; set; } = new List<IFlagSessionLayer>();
    }

    public class SetupStream : StreamBase, ISetupStream
    {
        public ISetup Setup { get; set; } = new SetupData();

        public override void Export()
        {
            Alias = Path.GetFileName(Path.GetDirectoryName(File));
            base.Export();
        }
    }

    public class SetupData : ISetup
    {
        public IList<IClient> Clients { get; set; } = new List<IClient>();
        public IList<IFarm> Farms { get; set; } = new List<IFarm>();
        public IList<IField> Fields { get; set; } = new List<IField>();
        public IList<IChemical> Chemicals { get; set; } = new List<IChemical>();
        public IList<IChemicalType> ChemicalTypes { get; set; } = new List<IChemicalType>();
    }

    public class Client : IClient { public string Name { get; set; } }
    public class Farm : IFarm { public string Name { get; set; } public IClient Client { get; set; } }
    public class Field : IField { public long ID { get; set; } public string Name { get; set; } public IFarm Farm { get; set; } }

    public class MBR : IMBR { public double North { get; set; } public double South { get; set; } public double East { get; set; } public double West { get; set; } }
    public class SpatialPoint : ISpatialPoint { public INumber Latitude { get; set; } public INumber Longitude { get; set; } }
    public class GuidancePoint : IAPoint, IBPoint { public double Latitude { get; set; } public double Longitude { get; set; } }
    public class TramLineAttribute : ITramLineAttribute { public int TrackCount { get; set; } public int TrackInterval { get; set; } }
    public class HeadlandGroup : IHeadlandGroup { public string Name { get; set; } public double Offset { get; set; } }
    public class Flag : IFlag { public string Name { get; set; } }
    public class FlagSessionLayer : IFlagSessionLayer
    {
        public FlagType FlagType { get; set; }
        public IFlag NamedFlag { get; set; }
        public ISpatialShapeLayer ShapeLayer { get; set; }
    }

    /// <summary>Guidance item whose point layer is kept in the stream's file (so ImportSpatialLayer has nothing more to read).</summary>
    public abstract class GuidanceItem : ISpatialGuidanceItem
    {
        public string Name { get; set; }
        public IMBR MBR { get; set; }
        public VariableNumber Northing { get; set; }
        public VariableNumber Easting { get; set; }
        public ISpatialShapeLayer ShapeLayer { get; set; }
        public ISpatialValueDouble Slope { get; set; }
        [JsonIgnore] public ISpatialLayer SpatialLayer => ShapeLayer;
        public void ImportSpatialLayer()
        {
            if (ShapeLayer == null) throw new InvalidDataException("No spatial layer for " + Name);
        }
    }

    public class CurvedTrackLine : GuidanceItem, ICurvedTrackLine { public ISpatialPoint RefPoint { get; set; } }

    public class ABCurve : GuidanceItem, IABCurve
    {
        public long FieldID { get; set; }
        public ISpatialPoint APoint { get; set; }
        public ISpatialPoint BPoint { get; set; }
        public VariableNumber Heading { get; set; }
        public GeometryType GeometryType { get; set; }
        public long NumberOfSegments { get; set; }
        public ITramLineAttribute TramLineAttribute { get; set; }
    }

    public class ABLine : IABLine
    {
        public string Name { get; set; }
        public IAPoint APoint { get; set; }
        public IBPoint BPoint { get; set; }
        public DefinedTypeValue LineType { get; set; }
        public VariableNumber Heading { get; set; }
        public INumber EastShiftComponent { get; set; }
        public INumber NorthShiftComponent { get; set; }
    }

    public class BoundaryAttribute : IBoundaryAttribute { public long ID { get; set; } public string Name { get; set; } public bool IsPassable { get; set; } }

    public class Boundary : IBoundary
    {
        public long FieldID { get; set; }
        public IMBR MBR { get; set; }
        public ISpatialShapeLayer ShapeLayer { get; set; }
        public IList<IBoundaryAttribute> InteriorBoundaryAttributes { get; set; } = new List<IBoundaryAttribute>();
        [JsonIgnore] public IBoundaryColumns SpatialColumns => new BoundaryColumns((DefShapeLayerBase)ShapeLayer);
    }

    /// <summary>Boundary columns kept as named value columns of the boundary layer.</summary>
    class BoundaryColumns : IBoundaryColumns
    {
        readonly DefShapeLayerBase _layer;
        public BoundaryColumns(DefShapeLayerBase layer) { _layer = layer; }
        /// <summary>ShapeType and Attribute (as a survey's boundary is read) are the Type and AttributeRefEId columns.</summary>
        public IBoundaryColumn this[BoundaryColumnType column] => new BoundaryColumn(_layer.Column(
            column == BoundaryColumnType.ShapeType ? "Type" : column == BoundaryColumnType.Attribute ? "AttributeRefEId" : column.ToString()));
    }

    class BoundaryColumn : IBoundaryColumn
    {
        readonly SpatialColumn _column;
        public BoundaryColumn(SpatialColumn column) { _column = column; }
        public long Value { get { double v = _column.Value; return double.IsNaN(v) ? -1 : (long)v; } set { _column.Value = value; } }
    }
}
