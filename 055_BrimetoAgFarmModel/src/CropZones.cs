namespace Brimeto.Ag.FarmModel.CropZones
{
    /// <summary>A crop's area within a field for one season (002 imports the namespace; no member is used).</summary>
    public class CropZone
    {
    }
}

namespace Brimeto.Ag.FarmModel.Prescription
{
    /// <summary>A named value attached to a prescription data set (002 names the type; no member is used).</summary>
    public class DataSetAttribute
    {
    }
}
