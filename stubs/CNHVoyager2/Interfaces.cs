// Stands in for the CNH Voyager 2 SDK (CNHVoyager2): its interfaces and enumerations, as 035_TeltanoCNH
// (setup side: building a card) and 025_ICN1 (read side: opening a card) call them.
using System;
using System.Collections;

namespace CNHVoyager2
{
    // Members that the two callers spell differently share one value. Task enumerations print as
    // <type name><suffix>, the reader cutting the type name off by its length (WorkStatus 19, attribute 18,
    // GPS fix 17): the long name is declared second, which is the one Mono's ToString gives (seen).
    public enum CNHV2PolygonType { CNHV2_POLYGON_BOUNDARY = 0, CNH_BOUNDARY_POLYGON = 0, CNHV2_POLYGON_OBSTACLE = 1, CNH_OBSTACLE_POLYGON = 1 }
    public enum CNHV2DAdditionalInterface { MACHDATA_ADDITIONAL_INTF_OBSTACLE = 0, CNH_ADDITIONAL_INTERFACE_OBSTACLE_COLL = 0 }
    public enum CNHV2ObstacleType { CNHV2_OBSTACLE_PASSABLE = 0, CNHV2_OBSTACLE_NOT_PASSABLE = 1 }
    public enum CNHV2BoundaryObstacleType { CNHV2_BOUNDARY_BOUNDARY = 0, CNHV2_BOUNDARY_HEADLAND = 1 }
    public enum CNHV2ProductForm { PF_Solid = 0, PF_Liquid = 1, PF_Dry = 2 }
    public enum CNHV2ProductUsage { PU_Variety = 0, PU_LiquidFertilizer = 1, PU_Other = 2 }
    public enum CNHV2SwathType { CNHV2_AB_LINE = 0, CNHV2_CURVE = 1, CNHV2_ADAPTIVE_CURVE = 2 }
    public enum CNHV2OperationType { CNH_OTHER = 0, CNH_HARVESTER = 1, CNH_FORAGE_HARVESTER = 2, CNH_PLANTER = 3, CNH_SPRAYER = 4 }
    public enum CNHV2WorkStatusType { CNH_WS_OK = 0, CNHV2WorkStatusTypeOK = 0, CNHV2WorkStatusTypeNotWorking = 1 }
    public enum CNHV2GPSFixStatus { CNHV2GPSFixStatusNoFix = 0, CNHV2GPSFixStatusGPS = 1, CNHV2GPSFixStatusDGPS = 2, CNHV2GPSFixStatusRTK = 4 }
    public enum CNHV2AttributeType
    {
        CNH_AT_ABS_ELEVATION = 0, CNHV2AttributeTypeAbsElevation = 0,
        CNH_AT_TIME_FIX_QUALITY = 1, CNHV2AttributeTypeTimeFixQuality = 1,
        CNH_AT_TIMESTAMP = 2, CNHV2AttributeTypeTimestamp = 2,
        CNH_AT_RAW_MASS = 3, CNHV2AttributeTypeRawMass = 3,
        CNH_AT_MOISTURE = 4, CNHV2AttributeTypeMoisture = 4,
        CNH_AT_WET_MASS = 5, CNHV2AttributeTypeWetMass = 5,
        CNH_AT_CLEAN_MASS = 6, CNHV2AttributeTypeCleanMass = 6,
        CNHV2AttributeTypeAppliedRate = 7,
        CNHV2AttributeTypeWorkState = 8
    }

    /// <summary>A SUID as the read side hands it out: text to one caller, a number (hex value) to another.</summary>
    public struct CNHV2SUID
    {
        readonly string _s;
        public CNHV2SUID(string s) { _s = s ?? ""; }
        public static implicit operator string(CNHV2SUID s) { return s._s ?? ""; }
        public static implicit operator uint(CNHV2SUID s) { uint v; return uint.TryParse(s._s, System.Globalization.NumberStyles.HexNumber, null, out v) ? v : 0; }
        public static bool operator ==(CNHV2SUID a, CNHV2SUID b) { return (a._s ?? "") == (b._s ?? ""); }
        public static bool operator !=(CNHV2SUID a, CNHV2SUID b) { return !(a == b); }
        public override bool Equals(object o) { return o is CNHV2SUID && this == (CNHV2SUID)o; }
        public override int GetHashCode() { return (_s ?? "").GetHashCode(); }
        public override string ToString() { return _s ?? ""; }
    }

    // ---- geometry ----
    public interface ICNHV2SpatialPoint { double Latitude { get; set; } double Longitude { get; set; } }
    public interface ICNHV2SpatialPointColl : IEnumerable
    {
        int Count { get; }
        ICNHV2SpatialPoint Entry(int i);
        void NewPoint(double latitude, double longitude, ref ICNHV2SpatialPoint point);
    }
    public interface ICNHV2SpatialPolygon { CNHV2PolygonType Type { get; set; } ICNHV2SpatialPointColl SpatialPointCollection { get; } }
    public interface ICNHV2SetupDatum { double EPSG { get; set; } DateTime ReferenceDate { get; set; } }

    // ---- growers, farms, fields ----
    public interface ICNHV2Grower { string SUID { get; } string Name { get; } }
    public interface ICNHV2SetupGrower : ICNHV2Grower { new string Name { get; set; } }
    public interface ICNHV2GrowerColl : IEnumerable { int Count { get; } ICNHV2Grower Entry(int i); }
    public interface ICNHV2SetupGrowerColl : IEnumerable
    {
        void NewSetupGrower(ref ICNHV2SetupGrower grower, string suid);
        void IsGrowerInColl(ref string suid, ref ICNHV2SetupGrower grower);
        void AddGrower(ICNHV2Grower grower, ref ICNHV2SetupGrower added);
    }

    public interface ICNHV2Farm { string SUID { get; } string Name { get; } string GrowerName { get; } ICNHV2FieldColl FieldCollection { get; } }
    public interface ICNHV2SetupFarm
    {
        string SUID { get; }
        string Name { get; set; }
        string GrowerSUID { get; }
        ICNHV2SetupGrower SetupGrower { get; set; }
        ICNHV2SetupFieldColl SetupFieldCollection { get; }
    }
    public interface ICNHV2FarmColl : IEnumerable { int Count { get; } ICNHV2Farm Entry(int i); }
    public interface ICNHV2SetupFarmColl : IEnumerable
    {
        void NewSetupFarm(ref ICNHV2SetupFarm farm, string suid);
        void IsFarmInColl(ref string suid, ref ICNHV2SetupFarm farm);
        void AddFarm(ICNHV2Farm farm, ref ICNHV2SetupFarm added);
    }

    public interface ICNHV2Field
    {
        string SUID { get; }
        string Name { get; }
        double Area { get; }
        ICNHV2Farm Farm { get; }
        ICNHV2Boundary Boundary { get; }
        ICNHV2GuidanceColl GuidanceCollection { get; }
        ICNHV2TaskColl TaskCollection { get; }
        ICNHV2SetupObstacleColl GetAdditionalInterface(CNHV2DAdditionalInterface which);
    }
    public interface ICNHV2SetupField
    {
        string SUID { get; }
        string Name { get; set; }
        double Area { get; set; }
        ICNHV2SetupBoundary SetupBoundary { get; }
        ICNHV2SetupPrescriptionColl SetupPrescriptionCollection { get; }
        ICNHV2SetupGuidanceColl SetupGuidanceCollection { get; }
        ICNHV2SetupTaskColl SetupTaskCollection { get; }
        ICNHV2SetupObstacleColl GetAdditionalInterface(CNHV2DAdditionalInterface which);
    }
    public interface ICNHV2FieldColl : IEnumerable { int Count { get; } ICNHV2Field Entry(int i); }
    public interface ICNHV2SetupFieldColl : IEnumerable
    {
        void NewSetupField(ref ICNHV2SetupField field, string suid);
        void IsFieldInColl(ref string suid, ref ICNHV2SetupField field);
        void AddField(ICNHV2Field field, ref ICNHV2SetupField added);
    }

    // ---- boundaries and obstacles ----
    public interface ICNHV2BoundaryPolygon { string Name { get; } ICNHV2SpatialPolygon SpatialPolygon { get; } }
    public interface ICNHV2SetupBoundaryPolygon : ICNHV2BoundaryPolygon { new string Name { get; set; } CNHV2BoundaryObstacleType BoundaryType { get; set; } }
    public interface ICNHV2BoundaryPolygonColl : IEnumerable { int Count { get; } ICNHV2BoundaryPolygon Entry(int i); }
    public interface ICNHV2Boundary { ICNHV2BoundaryPolygonColl BoundaryPolygonCollection { get; } }
    public interface ICNHV2SetupBoundary
    {
        ICNHV2SetupBoundaryPolygon NewSetupBoundaryPolygon(CNHV2PolygonType type);
        ICNHV2SetupDatum CreateDatum();
    }
    public interface ICNHV2Obstacle { string Name { get; } ICNHV2SpatialPolygon SpatialPolygon { get; } }
    public interface ICNHV2SetupObstacle : ICNHV2Obstacle
    {
        new string Name { get; set; }
        CNHV2ObstacleType ObstacleType { get; set; }
        CNHV2BoundaryObstacleType ObstacleSubType { get; set; }
    }
    public interface ICNHV2ObstacleColl : IEnumerable { int Count { get; } }
    public interface ICNHV2SetupObstacleColl : ICNHV2ObstacleColl { ICNHV2SetupObstacle NewSetupObstacle(CNHV2PolygonType type); }

    // ---- guidance ----
    public interface ICNHV2Guidance
    {
        CNHV2SUID SUID { get; }
        uint SwathNumber { get; }
        string SwathGroup { get; }
        string Name { get; }
        ICNHV2SpatialPointColl SpatialPointCollection { get; }
    }
    public interface ICNHV2SetupGuidance
    {
        string SUID { get; }
        CNHV2SwathType SwathType { get; set; }
        string SwathGroup { get; set; }
        int SwathNumber { get; set; }
        string Name { get; set; }
        DateTime DateCreated { get; set; }
        DateTime DateModified { get; set; }
        ICNHV2SpatialPointColl SpatialPointCollection { get; }
        ICNHV2SetupDatum CreateDatum();
    }
    public interface ICNHV2GuidanceColl : IEnumerable { int Count { get; } ICNHV2Guidance this[int i] { get; } ICNHV2Guidance Entry(int i); }
    public interface ICNHV2SetupGuidanceColl : IEnumerable
    {
        ICNHV2SetupGuidance NewSetupGuidance();
        void IsGuidanceInColl(ref string suid, ref ICNHV2SetupGuidance guidance);
        void AddGuidance(ICNHV2Guidance guidance, ref ICNHV2SetupGuidance added);
    }

    // ---- prescriptions and products ----
    public interface ICNHV2SetupPrescription
    {
        string Name { get; set; }
        string ProductSUID { get; set; }
        CNHV2ProductForm ProductForm { get; set; }
        ICNHV2SpatialPolygon NewPolygon(double rate);
    }
    public interface ICNHV2SetupPrescriptionColl { ICNHV2SetupPrescription NewPrescription(string suid); }
    public interface ICNHV2SetupProduct { string Name { get; set; } CNHV2ProductForm Form { get; set; } CNHV2ProductUsage Usage { get; set; } }
    public interface ICNHV2SetupProductColl { void NewSetupProduct(ref ICNHV2SetupProduct product, string suid); }

    // ---- tasks (logged operations) ----
    public interface ICNHV2Attribute { CNHV2AttributeType Type { get; } dynamic Value { get; } }
    public interface ICNHV2DatasetSample
    {
        int ID { get; }
        int ID_VBSafe { get; }
        IEnumerable AttributeCollection { get; }
        CNHV2WorkStatusType WorkStatus { get; }
        double Latitude { get; }
        double Longitude { get; }
        double Elevation { get; }
        double Heading { get; }
        double Distance { get; }
        double Width { get; }
        double SamplingInterval { get; }
        int NumSatellites { get; }
        CNHV2GPSFixStatus GPSFixStatus { get; }
        DateTime Timestamp { get; }
    }
    public interface ICNHV2DatasetSampleColl : IEnumerable { int Count { get; } ICNHV2DatasetSample this[int i] { get; } }
    public interface ICNHV2Dataset { ICNHV2DatasetSampleColl DatasetSampleCollection { get; } }
    public interface ICNHV2DatasetColl { int Count { get; } ICNHV2Dataset this[int i] { get; } }
    public interface ICNHV2Task
    {
        string SUID { get; }
        string Name { get; }
        string OperationName { get; }
        CNHV2OperationType OperationType { get; }
        bool HasSpatialData { get; }
        ICNHV2Field Field { get; }
        ICNHV2DatasetColl DatasetCollection { get; }
    }
    public interface ICNHV2TaskColl : IEnumerable
    {
        int Count { get; }
        ICNHV2Task Entry(int i);
        void IsTaskInColl(ref string suid, ref ICNHV2Task task);
    }
    public interface ICNHV2SetupTaskColl { void AddTask(ICNHV2Task task, ref ICNHV2Task added); }

    // ---- cards ----
    public interface ICNHV2Card
    {
        void OpenCard(string folder);
        ICNHV2GrowerColl GrowerCollection { get; }
        ICNHV2FarmColl FarmCollection { get; }
        ICNHV2TaskColl TaskCollection { get; }
    }
    public interface ICNHV2SetupCard
    {
        string CardName { get; }
        void OpenCard(string folder);
        void WriteCard();
        ICNHV2SetupGrowerColl SetupGrowerCollection { get; }
        ICNHV2SetupFarmColl SetupFarmCollection { get; }
        ICNHV2SetupProductColl SetupProductCollection { get; }
    }
}
