using Xunit;

namespace CSTests
{
    public class SmokeTests
    {
        [Fact]
        public void CpfCheck() => Assert.True(ODocs.Funcs.IsCpf("52998224725"));
    }
}
