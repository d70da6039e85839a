using System;
using System.IO;
using Bentley.Connect.Advisor.Api2;
using Xunit;

namespace BackEnd.Tests
{
    [Collection("Environment")]
    public class AdvisorApiTests
    {
        [Fact]
        public void CreateApiLoadsTheFactoryFromTheDetectedInstall()
        {
            string factoryDirectory = Path.GetDirectoryName(typeof(Bentley.Connect.Advisor.ApiFactory.CAApiFactory).Assembly.Location);
            CAApiFactory.SetApiSettingValue(CAApiSettings.DetectedImplementationDirectory, null);
            try
            {
                // A configured directory that exists nowhere stops the load.
                CAApiFactory.SetApiSettingValue(CAApiSettings.DetectedImplementationDirectory, "no-such-advisor-folder");
                Assert.Null(CAApiFactory.CreateApi());
                CAApiFactory.SetApiSettingValue(CAApiSettings.DetectedImplementationDirectory, null);

                Environment.SetEnvironmentVariable("CA_SERVICE_DEBUG", factoryDirectory);
                ICAApi2 api = CAApiFactory.CreateApi();
                Assert.NotNull(api);
                Assert.Equal(factoryDirectory, CAApiFactory.ImplementationDirectory);
                Assert.True(CAApiFactory.IsAdvisorInstalled());
                Assert.Equal(0, api.BeginInitialize());
                Assert.Equal(0, api.FinishInitialize());
                Assert.Equal(0, api.Show("contours"));
                Assert.True(api.IsAdvisorDialogOpen());
            }
            finally
            {
                Environment.SetEnvironmentVariable("CA_SERVICE_DEBUG", null);
                CAApiFactory.SetApiSettingValue(CAApiSettings.DetectedImplementationDirectory, null);
            }
        }

        [Fact]
        public void SettingsRoundTripAndFallBackToTheirDefaults()
        {
            CAApiFactory.ProductId = 1234;
            CAApiFactory.OpenCAOnWhatsNew = true;
            CAApiFactory.ProductName = "Back end";
            Assert.Equal(1234, CAApiFactory.ProductId);
            Assert.True(CAApiFactory.OpenCAOnWhatsNew);
            Assert.Equal("Back end", CAApiFactory.GetApiSettingValue(CAApiSettings.ProductName));

            CAApiFactory.SetApiSettingValue(CAApiSettings.ProductId, "1,000");
            CAApiFactory.SetApiSettingValue(CAApiSettings.OpenCAOnWhatsNew, "yes");
            Assert.Equal(-1, CAApiFactory.ProductId);
            Assert.False(CAApiFactory.OpenCAOnWhatsNew);
            CAApiFactory.SetApiSettingValue(CAApiSettings.ProductId, null);
            CAApiFactory.SetApiSettingValue(CAApiSettings.OpenCAOnWhatsNew, null);
        }
    }
}
