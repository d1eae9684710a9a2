namespace Teltano.GeoAPI.Tables
{
    /// <summary>
    /// The namespace callers import (no type of it is used).
    /// </summary>
    internal static class TableNames
    {
    }
}
