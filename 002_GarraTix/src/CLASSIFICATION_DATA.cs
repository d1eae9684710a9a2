using System.Collections.Generic;

namespace GarraTix
{
    /// <summary>Classified objects handed to SHP_EXPORT.ExportSHP(CLASSIFICATION_DATA); the list of objects is all its callers read.</summary>
    internal class CLASSIFICATION_DATA
    {
        internal class APObject { }
        internal List<APObject> APObjects = new List<APObject>();
    }
}
