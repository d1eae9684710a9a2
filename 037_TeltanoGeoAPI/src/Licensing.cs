using Teltano.Licensing;

namespace Teltano.GeoAPI
{
    /// <summary>
    /// GeoAPI's own feature check, built like Teltano.FieldData.Licensing: only a success is
    /// cached.
    /// </summary>
    internal static class Licensing
    {
        internal static bool authorized { get; private set; } = false;

        internal static bool ValidateFeature(string feature)
        {
            if (!authorized)
            {
                authorized = LicenseProvider.ValidateFeature(feature);
            }
            return authorized;
        }
    }
}
