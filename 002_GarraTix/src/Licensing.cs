/*
 * Caches a positive licence check: once any feature validates, authorized stays true and later
 * calls skip LicenseProvider.
 */
using Teltano.Licensing;

namespace GarraTix
{
    internal class Licensing
    {
        internal static bool authorized { get; private set; }

        internal static bool ValidateFeature(string feature)
        {
            if (!authorized)
                authorized = LicenseProvider.ValidateFeature(feature);
            return authorized;
        }
    }
}
