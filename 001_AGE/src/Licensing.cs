/*
 * Checks license features through the Teltano license provider and remembers a granted result in
 * one static flag shared by all callers.
 */
using System.Windows.Forms;
using Teltano.GeoAPI;
using NetTopologySuite.IO;
using NetTopologySuite.Geometries;
using Amazon.S3;
using Amazon.S3.Transfer;
using Amazon.Runtime;
using Amazon;
using System.IO.Compression;
using NetTopologySuite.Operation.Union;
using NetTopologySuite.Simplify;
using NetTopologySuite.Operation;
using Newtonsoft.Json;
using Teltano.FieldData;
using System.Security.Cryptography;


namespace AGE
{
    internal class Licensing
    {
        /// <summary>
        /// Starts false and can only be changed inside this class. Once set to true, nothing shown
        /// here resets it.
        /// </summary>
        internal static bool authorized { get; private set; }

        internal static bool ValidateFeature(string feature)
        {
            // The provider is called only while no check has succeeded yet. After any feature
            // validates, every later call returns true for any feature name without asking the
            // provider again.
            if (!authorized)
                authorized = Teltano.Licensing.LicenseProvider.ValidateFeature(feature);
            return authorized;
        }
    }
}
