/*
 * Base addresses and path segments that callers concatenate into request URLs. The API and auth
 * bases can each be overridden by an environment variable, read once when the class is first used.
 */
namespace Teltano.BRIMETO.AgAPI
{
    public class ApiURLs
    {
        public ApiURLs()
        {
        }

        public static string _basePlatformUrl = "https://www.brimetoag.com";
        /// <summary>
        /// A set variable replaces the whole default base; the path segments below, which each
        /// begin with a slash, are appended to it.
        /// </summary>
        public static string _baseApi = System.Environment.GetEnvironmentVariable("BrimetoAgApi") ?? "https://cloud.api.brimeto.com/Brimeto-Ag-Software/externalApi/3.0";
        public static string _baseAuth = System.Environment.GetEnvironmentVariable("BrimetoAgAuth") ?? "https://id.brimeto.com/oauth";
        /// <summary>
        /// _authorizeUrl and _logoutUrl are joined to _baseAuth, and _organizationsAuth to
        /// _basePlatformUrl, in ApiCredentials.
        /// </summary>
        public static string _authorizeUrl = "/authorize";
        public static string _tokenUrl = "/token";
        public static string _logoutUrl = "/logout";
        public static string _organizationsAuth = "/ThirdPartyAccess/ThirdPartyAuthorizationRedirect";
        public static string _organizations = "/config/organizations";
        public static string _clients = "/clients";
        public static string _farms = "/farms";
        public static string _fields = "/fields";
        public static string _boundaries = "/boundaries";
        public static string _guidances = "/guidancelines";
        public static string _landmarks = "/landmarks";
        public static string _cropZones = "/cropzones";
        public static string _fieldOperations = "/equipmentactivities";
        public static string _layers = "/layers";
        public static string _layerSensors = "/sensors";
        public static string _layerSamples = "/samples";
        public static string _workorders = "/workorders";
        public static string _files = "/files";
    }
}
