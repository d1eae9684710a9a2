using System;
using System.Linq;
using System.Reflection;
using LanteLin.Models;
using LanteLin.Sources;
using LanteLinServerStandIn;
using Xunit;

namespace LanteLin.Tests
{
    /// <summary>
    /// ApiClient's calls against the stand-in service (base URL set on the internal Program as the
    /// LanteLinApi setting does): token exchange and refresh, companies, the import and its error reasons.
    /// </summary>
    public class ApiClientTests : IDisposable
    {
        readonly LanteLinServer server = new LanteLinServer();
        readonly string xml = "<?xml version=\"1.0\" encoding=\"utf-8\"?><ISO11783_TaskData VersionMajor=\"4\" VersionMinor=\"0\" DataTransferOrigin=\"1\"><PFD A=\"PFD1\" C=\"F\" D=\"1\" /></ISO11783_TaskData>";

        public ApiClientTests()
        {
            typeof(ApiClient).Assembly.GetType("LanteLin.Program").GetField("_baseUrlApi").SetValue(null, server.BaseUrl);
        }

        public void Dispose() => server.Dispose();

        ApiClient Client(string token) => new ApiClient(new ApiCredentials { AccessToken = token, VouchCookie = "c" });

        [Fact]
        public void ExchangedTokenSignsRequestsAndRefreshes()
        {
            var anonymous = Client("none");
            Assert.ThrowsAny<Exception>(() => anonymous.GetCompanies().GetAwaiter().GetResult());

            ExchangeToken token = anonymous.ExchangeToken("abc").Result;
            Assert.StartsWith("auth-abc", token.AuthToken);
            Assert.True(token.Expiration > DateTime.UtcNow);
            server.AddCompany("Empresa X");
            Assert.Equal("Empresa X", Client(token.AuthToken).GetCompanies().Result.Single().Name);

            ExchangeToken renewed = anonymous.TokenRefresh(token).Result;
            Assert.NotEqual(token.AuthToken, renewed.AuthToken);
            Assert.Single(Client(renewed.AuthToken).GetCompanies().Result);
            // The old token and its refresh token are spent.
            Assert.ThrowsAny<Exception>(() => Client(token.AuthToken).GetCompanies().GetAwaiter().GetResult());
            Assert.ThrowsAny<Exception>(() => anonymous.TokenRefresh(token).GetAwaiter().GetResult());
        }

        [Fact]
        public void CompaniesAreRead()
        {
            Guid id = server.AddCompany("Empresa X");
            server.AddAccessToken("t");
            CompanyModel company = Client("t").GetCompanies().Result.Single();
            Assert.Equal(id, company.CompanyId);
            Assert.True(company.Paid);
            Assert.True(company.Active);
            Assert.Equal("metric", company.Uom);
        }

        [Fact]
        public void ImportAnswersItsErrorReasons()
        {
            Guid id = server.AddCompany("Empresa X");
            server.AddAccessToken("t");
            var client = Client("t");

            IsoXmlImportResult Import(Guid company, string text) =>
                client.ImportISOXML(new ImportIsoXmlModel { CompanyId = company, PartnerId = "p", Xml = text }).Result;

            Assert.Equal(IsoXmlImportResultErrorReason.EmptyXML, Import(id, "").ErrorReason);
            Assert.Equal(IsoXmlImportResultErrorReason.XMLFormatError, Import(id, "<ISO11783_TaskData>").ErrorReason);
            Assert.Equal(IsoXmlImportResultErrorReason.MissingCompany, Import(Guid.Empty, xml).ErrorReason);
            Assert.Equal(IsoXmlImportResultErrorReason.InvalidCompany, Import(Guid.NewGuid(), xml).ErrorReason);
            Assert.Empty(server.Imports);

            var ok = Import(id, xml);
            Assert.True(ok.Success);
            Assert.Equal(IsoXmlImportResultErrorReason.None, ok.ErrorReason);
            Assert.Equal(xml, (string)server.Imports.Single()["xml"]);
        }

        [Fact]
        public void MontaUrlJoinsQueryParameters()
        {
            Assert.Equal("/x?a=1&b=2", ApiClient.MontaURL("/x", new System.Collections.Generic.Dictionary<string, string> { ["a"] = "1", ["b"] = "2" }));
            Assert.Equal("/x", ApiClient.MontaURL("/x"));
        }
    }
}
