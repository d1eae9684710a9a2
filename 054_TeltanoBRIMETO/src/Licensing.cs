using Teltano.Licensing;

namespace Teltano.BRIMETO
{
    internal class Licensing
    {
        internal static bool authorized { get; private set; } = false;
        /// <summary>
        /// Only a success is cached; a failed check is asked again on every call.
        /// </summary>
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
