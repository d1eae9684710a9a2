/*
 * Decodes a two-string license (file text plus a caller secret), checks its owner and expiry
 * against a network time source, and answers feature queries. Each check writes its failure
 * message to the shared _exception field, which LicenseProvider reads to build its error.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using Teltano.Codificacao;

namespace Teltano.Licensing
{
	internal class LicenseManager
	{
		/// <summary>
		/// Holds the last failure message; it is empty or null after a success and is shared by all
		/// calls.
		/// </summary>
		internal static string _exception;

		static LicenseManager()
		{
			LicenseManager._exception = string.Empty;
		}

		internal static List<LicenseModel> DecodeLicense(List<string> licenseIds)
		{
			List<LicenseModel> licenseModels;
			// Anything other than exactly two strings yields null.
			if (licenseIds == null || licenseIds.Count != 2)
			{
				licenseModels = null;
			}
			else
			{
				List<LicenseModel> models = new List<LicenseModel>()
				{
					new LicenseModel(),
					new LicenseModel()
				};
				try
				{
					// Both strings use ";;" between fields: index 0 is the owner, 1 the features,
					// 2 the due date, and later fields are ignored. Split always returns at least
					// one part, so secretParts[0] exists.
					string[] licenseParts = licenseIds[0].Split(new string[] { ";;" }, StringSplitOptions.None);
					string[] secretParts = licenseIds[1].Split(new string[] { ";;" }, StringSplitOptions.None);
					for (int i = 0; i < licenseParts.Length; i++)
					{
						string text = licenseParts[i];
						string item = "";
						if (i == 0)
						{
							item = secretParts[i];
							models[0].Owner = COD.Decodifica(text);
							// The secret holds the owner reversed, so it is decoded and flipped
							// back before ValidateLicense compares the two.
							models[1].Owner = Utils.Reverse(COD.Decodifica(item));
						}
						else if (i == 1)
						{
							// Features are separated by "||" and each one is decoded separately.
							string[] featureParts = text.Split(new string[] { "||" }, StringSplitOptions.None);
							List<string> features = new List<string>();
							foreach (string str in featureParts)
							{
								features.Add(COD.Decodifica(str));
							}
							models[0].Features = features;
						}
						else if (i == 2)
						{
							// Parsed with Brazilian Portuguese culture, so the day comes before
							// the month.
							models[0].DueDate = Convert.ToDateTime(COD.Decodifica(text), new CultureInfo("pt-BR"));
						}
					}
				}
				catch (Exception exception)
				{
					// Keeps the message for callers, then rethrows.
					LicenseManager._exception = exception.Message;
					throw exception;
				}
				licenseModels = models;
			}
			return licenseModels;
		}

		internal static DateTime GetNistTime()
		{
			DateTime maxValue = DateTime.MaxValue;
			try
			{
				// Uses the daytime protocol on TCP port 13 and reads the reply to the end of the
				// stream.
				TcpClient tcpClient = new TcpClient("time.nist.gov", 13);
				using (StreamReader streamReader = new StreamReader(tcpClient.GetStream()))
				{
					string end = streamReader.ReadToEnd();
					// Characters 7 to 23 of the reply hold "yy-MM-dd HH:mm:ss". They are read as
					// UTC and returned as local time.
					maxValue = DateTime.ParseExact(end.Substring(7, 17), "yy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal);
				}
			}
			catch
			{
			}
			// DateTime.MaxValue signals that the time could not be fetched or parsed.
			return maxValue;
		}

		internal static bool ValidadeFeature(string feature)
		{
			bool flag;
			LicenseModel licenseModel = LicenseProvider.validLicenseInfo;
			if (licenseModel == null || licenseModel.Features == null || licenseModel.Features.Count == 0)
			{
				LicenseManager._exception = "License feature(s) not found or invalid";
				flag = false;
			}
			else if (!(licenseModel.Features[0] == "ALL"))
			{
				if (!string.IsNullOrEmpty(feature) && licenseModel.Features.Contains(feature))
				{
					LicenseManager._exception = null;
					flag = true;
				}
				else
				{
					LicenseManager._exception = "License feature(s) not found or invalid";
					flag = false;
				}
			}
			else
			{
				LicenseManager._exception = null;
				flag = true;
			}
			return flag;
		}

		internal static bool ValidateLicense(List<LicenseModel> licenses)
		{
			bool flag;
			bool ownerMatches = false;
			bool notExpired = false;
			if (licenses[0].Owner == licenses[1].Owner)
			{
				ownerMatches = true;
			}
			DateTime dueDate = licenses[0].DueDate;
			DateTime nistTime = LicenseManager.GetNistTime();
			// A date of 9999-12-31 marks the MaxValue fallback, so the local clock is used
			// instead.
			if (nistTime.ToShortDateString() == new DateTime(9999, 12, 31).ToShortDateString())
			{
				nistTime = DateTime.Now;
			}
			// The license stays valid while the current time is at or before the due date.
			notExpired = (nistTime <= dueDate ? true : false);
			// If both checks fail, the owner message is the one reported.
			if (!ownerMatches)
			{
				LicenseManager._exception = "Licensed for another company";
			}
			else if (!notExpired)
			{
				LicenseManager._exception = "Licensed expired! Please contact Teltano at www.teltano.example";
			}
			if (!ownerMatches | !notExpired)
			{
				flag = false;
			}
			else
			{
				LicenseManager._exception = string.Empty;
				flag = true;
			}
			return flag;
		}
	}
}
