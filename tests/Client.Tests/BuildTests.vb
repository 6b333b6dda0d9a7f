Public Class BuildTests
    <Fact>
    Public Sub TestAssemblyLoads()
        Assert.Equal("Client.Tests", GetType(BuildTests).Assembly.GetName().Name)
    End Sub
End Class
