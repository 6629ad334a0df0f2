Public Class DatabaseTests
    <Fact>
    Public Sub ReadsItsSettingsFromConfig()
        Dim api As New clsQADatabase(True)
        Assert.True(api.SQLServer())
        Assert.Equal("QA", api.strSQLDatabase)
    End Sub
End Class
