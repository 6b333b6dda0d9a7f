using Xunit;

public class BuildTests
{
    [Fact]
    public void TestAssemblyLoads() => Assert.Equal("Pms.Tests", typeof(BuildTests).Assembly.GetName().Name);
}
