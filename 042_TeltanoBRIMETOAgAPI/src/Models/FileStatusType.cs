/*
 * Lists the processing states of a file, numbered 0 to 4, with Unknown as 4.
 */
namespace Teltano.BRIMETO.AgAPI.Models
{
    public enum FileStatusType
    {
        New = 0,
        Incomplete = 1,
        Processed = 2,
        Failed = 3,
        Unknown = 4
    }
}
