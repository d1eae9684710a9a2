namespace Brimeto.Ag.FarmModel.CropZones
{
    /// <summary>A crop's area within a field for one season.</summary>
    public class CropZone : BaseObject
    {
        public CropZone(string key) : base(key) { }
        public string Name { get; set; }
        public Field Field { get; set; }
        public Crop Crop { get; set; }
    }
}

namespace Brimeto.Ag.FarmModel.Prescription
{
    /// <summary>A named value attached to a prescription data set.</summary>
    public class DataSetAttribute
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }
}
