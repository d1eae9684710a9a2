namespace GarraTix
{
    /// <summary>The makes and formats of the IMPORT/EXPORT trees; each node key is one of these names.</summary>
    public class Brands
    {
        public enum Name
        {
            WELVEDEX, AGRES, CNH, DJI, VELBEVO, MASSEY, VALTRA, FJDYNAMICS, HEXAGON, ISOXML, WELBEBEX, RALLARIA,
            JD_OPSCENTER, PLA, PRECISION_PLANTING, RAVEN, SHP, SOLINFTEC, PRIVEREX, SELVATRO, SELVATRO_TAP, BRIMETO,
            BRIMETO_AG, VERION, FLUX, MILLENNIUM, JD, GEOAGRICOLA, LEICA_GEOSYSTEMS, OBZERVER_MIRAI, LAUNCH_PAD
        }
    }
}
