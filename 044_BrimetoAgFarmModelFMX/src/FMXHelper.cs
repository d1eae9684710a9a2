/*
 * Enumerations of FMX application and guidance types; the explicit values make Seed 0 and jump
 * Unknown to 7, so Harvest follows at 8.
 */
using Brimeto.Ag.FarmModel.TaskData;
using Brimeto.Ag.FarmModel;

namespace Brimeto.Ag.FarmModel.FMX
{
    enum FMXAppType
    {
        Invalid = -1,
        Seed,
        Liquid,
        GranularSeed,
        Granular,
        Anhydrous,
        Unknown = 7,
        Harvest
    }
    enum FMXGuidanceType
    {
        AB,
        AB_CURVE,
        PIVOT,
        GENERIC_LINE,
        GENERIC_POINT,
        GENERIC_AREA,
        BOUNDARY_AREA,
        HEADLAND,
        AB_CONTOUR,
        FORMLINE,
        UNKNOWN
    };
}
