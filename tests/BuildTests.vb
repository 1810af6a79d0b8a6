Imports Xunit

Public Class BuildTests
    <Fact>
    Public Sub ResourcesLibraryLoads()
        Assert.Equal("VssLic", System.Reflection.Assembly.Load("VssLic").GetName().Name)
    End Sub
End Class
