/*
 * Builds a new string from the input's characters in reverse order; LicenseManager uses it to
 * restore the reversed owner held in the license secret.
 */
namespace Teltano.Licensing
{
	internal class Utils
	{
		public static string Reverse(string Input)
		{
			char[] charArray = Input.ToCharArray();
			string str = string.Empty;
			for (int i = charArray.Length - 1; i > -1; i--)
			{
				str = string.Concat(str, charArray[i].ToString());
			}
			return str;
		}
	}
}
