/*
 * Lists the reasons an ISO XML import result can give for failing, with None at zero as the value
 * an unset field holds.
 */
namespace LanteLin.Models
{
    public enum IsoXmlImportResultErrorReason
    {
        None = 0,
        /// <summary>
        /// The members after None take values 1, 2, 3 and so on in declaration order, so inserting
        /// or reordering entries changes the stored numbers.
        /// </summary>
        InternalError,
        EmptyImportModel,
        EmptyXML,
        XMLFormatError,
        InvalidTrackWidth,
        InvalidOperationType,
        MissingCompany,
        InvalidCompany,
        MissingGrower,
        MissingFarm,
        FarmMissingGrower,
        MissingField,
        FieldMissingFarm,
        MissingBoundary,
        MissingGuidanceGroup,
        BoundaryMissingExternalRing,
        InvalidBoundaryRing,
        IncorrectGuidancePatternType,
        InvalidABCurveLines,
        UnknownGuidancePatternType,
    }
}
