/*
 * Lists the formats a file's data can have. The explicit numbers 0 to 10 tie each integer to one
 * member, with Unknown as 10.
 */
namespace Teltano.BRIMETO.AgAPI.Models
{
    public enum FileDataType
    {
        BrimetoAgGPS = 0,
        BrimetoAgData = 1,
        CNHVoyager = 2,
        TASKDATA = 3,
        JDGreenStar = 4,
        AgLeaderAgData = 5,
        RavenBinary = 6,
        RavenFMIS = 7,
        LoupRDS = 8,
        PrecisionPlanting2020 = 9,
        Unknown = 10
    }
}
