/*
 * Entry point for licensing: Initialize finds teltano.lic, decodes and validates it against the
 * caller's secret, and publishes the result in static properties. ValidateFeature then answers
 * feature queries only after a successful Initialize. All state is static, so a later Initialize
 * replaces the earlier result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;

namespace Teltano.Licensing
{
	public class LicenseProvider
	{
		private string keyFileDirectory = string.Empty;

		public static bool autorized
		{
			get;
			private set;
		}

		public static Exception exception
		{
			get;
			private set;
		}

		public static LicenseModel validLicenseInfo
		{
			get;
			private set;
		}

		public static void Initialize(string secret, string keyFileDirectory)
		{
			// Resets first, so a failed call leaves the provider unauthorized instead of holding
			// an earlier license.
			LicenseProvider.validLicenseInfo = null;
			LicenseProvider.autorized = false;
			try
			{
				// Search order is the given directory, the executing assembly's directory, then
				// two fixed install folders. If none has the file, keyFileDirectory stays as given
				// and the not-found error below names it.
				if (!File.Exists(Path.Combine(keyFileDirectory, "teltano.lic")))
				{
					string directoryName = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
					if (!File.Exists(Path.Combine(directoryName, "teltano.lic")))
					{
						string agroCadDirectory = Path.Combine(new string[] { "C:\\Teltano\\AgroCAD\\DLLs" });
						if (!File.Exists(Path.Combine(agroCadDirectory, "teltano.lic")))
						{
							string agEngineDirectory = Path.Combine(new string[] { "C:\\Teltano\\AGENGINE\\DLLs" });
							if (File.Exists(Path.Combine(agEngineDirectory, "teltano.lic")))
							{
								keyFileDirectory = agEngineDirectory;
							}
						}
						else
						{
							keyFileDirectory = agroCadDirectory;
						}
					}
					else
					{
						keyFileDirectory = directoryName;
					}
				}
				string licensePath = Path.Combine(keyFileDirectory, "teltano.lic");
				if (!File.Exists(licensePath))
				{
					LicenseProvider.exception = new Exception(string.Concat("'", keyFileDirectory, "\\teltano.lic' not found."));
					throw LicenseProvider.exception;
				}
				string licenseText = File.ReadAllText(licensePath, Encoding.UTF8);
				// The file text goes first and the secret second, matching the order DecodeLicense
				// splits them in.
				List<LicenseModel> licenseModels = LicenseManager.DecodeLicense(new List<string>()
				{
					licenseText,
					secret
				});
				if (!LicenseManager.ValidateLicense(licenseModels))
				{
					LicenseProvider.exception = new Exception(LicenseManager._exception);
					throw LicenseProvider.exception;
				}
				LicenseProvider.autorized = true;
				// Only the license-file model is kept, and its features drive later
				// ValidateFeature calls.
				LicenseProvider.validLicenseInfo = licenseModels[0];
			}
			catch (Exception ex)
			{
				// Every failure, including decoding exceptions, ends here and nothing reaches the
				// caller, who must check autorized or exception.
				LicenseProvider.exception = new Exception(string.Concat("Invalid License\n\n", ex.Message));
			}
		}

		public static bool ValidateFeature(string feature)
		{
			bool flag;
			// Without a successful Initialize every feature is refused and _exception is left
			// untouched.
			if (!LicenseProvider.autorized)
			{
				flag = false;
			}
			else
			{
				flag = LicenseManager.ValidadeFeature(feature);
			}
			return flag;
		}
	}
}
