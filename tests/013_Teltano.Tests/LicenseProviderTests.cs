using System.IO;
using Teltano.Licensing;
using Xunit;

namespace Teltano.Licensing.Tests
{
    public class LicenseProviderTests
    {
        static string ScratchFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void MissingLicenceIsRefused()
        {
            string dir = ScratchFolder();
            LicenseProvider.Initialize("ANY", dir);
            Assert.False(LicenseProvider.autorized);
            Assert.Contains("Invalid License", LicenseProvider.exception.Message);
            Assert.Contains("teltano.lic' not found", LicenseProvider.exception.Message);
            Assert.False(LicenseProvider.ValidateFeature("ALL"));
        }

        [Fact]
        public void WrongLicenceIsRefused()
        {
            string dir = ScratchFolder();
            File.WriteAllText(Path.Combine(dir, "teltano.lic"), "NOT A LICENCE");
            LicenseProvider.Initialize("ANY", dir);
            Assert.False(LicenseProvider.autorized);
            Assert.StartsWith("Invalid License", LicenseProvider.exception.Message);
            Assert.Null(LicenseProvider.validLicenseInfo);
            Assert.False(LicenseProvider.ValidateFeature("PP-EXP"));
        }
    }
}
