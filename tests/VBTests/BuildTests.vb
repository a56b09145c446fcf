Imports Xunit

Public Class BuildTests
    <Fact>
    Public Sub CoreAssemblyIsReferenced()
        ' Loading by simple name throws if the referenced assembly cannot be resolved, so the name
        ' round trip proves the reference.
        Assert.Equal("DALLEDEX", System.Reflection.Assembly.Load("DALLEDEX").GetName().Name)
    End Sub
End Class
