/*
 * Writer settings that add nothing beyond the inherited Settings members.
 */
namespace Brimeto.Ag.FarmModel.FMX
{
    public class FMXWriterSettings : Settings
    {
        public FMXWriterSettings()
        { }
    }
}
