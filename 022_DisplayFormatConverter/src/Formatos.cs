/*
 * Five named format values, numbered from zero in declaration order.
 */
namespace Display_Format_Converter {
    internal enum Formatos {
        BRIMETO,
        SHP_GENERICO,
        GS3_2630,
        GS2_1800,
        GS2_2600,

    }
}
