using FenvaLio.NativeLogging.Provider;
using Xunit;

namespace BackEnd.Tests
{
    public class LoggingProviderTests
    {
        [Fact]
        public void DestroyLoggerSucceedsForAnyContext()
        {
            using (NativeInteropProvider provider = new NativeInteropProvider())
            {
                Assert.Equal(0, provider.destroyLogger(null));
            }
        }
    }
}
