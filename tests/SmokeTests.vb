Public Class SmokeTests
    <Fact>
    Public Sub Runs()
        Assert.Equal("abc", HelpersObnorelPublic.Data.DeserializeObject(Of String)(HelpersObnorelPublic.Data.SerializeObject("abc", True, "k"), True, "k"))
        Assert.ThrowsAny(Of Exception)(Function() HelpersObnorelPublic.Data.DeserializeObject(Of String)(HelpersObnorelPublic.Data.SerializeObject("abc", True, "k"), True, "j"))
    End Sub
End Class
