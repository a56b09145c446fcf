/*
 * Checks the grid assembly can be loaded by its name.
 */
using System.Reflection;
using Xunit;

public class BuildTests
{
    [Fact]
    public void GridAssemblyIsReferenced()
    {
        Assert.Equal("DALLEDEXT4Grid", Assembly.Load("DALLEDEXT4Grid").GetName().Name);
    }
}
