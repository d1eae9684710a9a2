using System;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace LanteLin.Sources
{
    /// <summary>
    /// What ApiClient signs its requests with: the bearer token and the Vouch cookie.
    /// </summary>
    public class ApiCredentials
    {
        public string AccessToken { get; set; }
        public string VouchCookie { get; set; }

        /// <summary>
        /// The credentials of LP.txt, as ApiClient reads them, when the service accepts them (the company list
        /// answers). Otherwise the sign-in page is shown in a Browser; the code it ends on is exchanged for a token.
        /// Null when neither gives a token.
        /// </summary>
        public static async Task<ApiCredentials> AutenticaAsync()
        {
            ApiCredentials credentials = new ApiCredentials();
            ApiClient client = new ApiClient(credentials);
            try
            {
                await client.GetCompanies();
                return credentials;
            }
            catch (Exception)
            {
            }

            Browser browser = new Browser();
            browser.url = Program._baseUrlApi + "/login";
            // The Browser hides itself once it has read the code; that ends the dialog.
            browser.VisibleChanged += (s, e) => { if (!browser.Visible) browser.DialogResult = DialogResult.OK; };
            browser.ShowDialog();
            if (String.IsNullOrEmpty(browser.cod))
                return null;
            try
            {
                ExchangeToken token = await client.ExchangeToken(browser.cod);
                return new ApiCredentials { AccessToken = token.AuthToken, VouchCookie = credentials.VouchCookie };
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
