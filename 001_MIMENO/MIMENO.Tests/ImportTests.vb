''' <summary>
''' Checks import definitions. A new template's trail ID and type read 0, and an ODBC definition's
''' query containing &lt;, &amp; and &gt; survives a getXML and setXML round trip through the
''' database. The delete flag reads back the True it was given.
''' </summary>
Public Class ImportTests
    <Fact>
    Public Sub NewTemplateHasItsIDAndTypeDefaulted()
        Dim t As New QATemplate
        Assert.Equal(0, t("QATableTrailID"))
        Assert.Equal(0, t("QATableType"))
    End Sub

    ''' <summary>setXML reads each field's text, so markup characters come back as they were.</summary>
    <Fact>
    Public Sub ImportDefinitionXmlKeepsMarkupCharacters()
        Dim api = DbSetup.Api()
        Dim odbc As New QAOdbc(api.ODBCs)
        odbc.strOdbcName = DbSetup.Unique("I")
        odbc.Query = "SELECT * FROM T WHERE A < 1 & B > 2"
        api.ODBCs.Add(odbc)
        Dim copy As New QAOdbc(api.ODBCs)
        Assert.True(copy.setXML(api.ODBCs.Populate(odbc.strOdbcName).getXML()))
        Assert.Equal(odbc.Query, copy.Query)
    End Sub

    <Fact>
    Public Sub DeleteFlagSetTrueReadsTrue()
        Dim odbc As New QAOdbc(DbSetup.Api().ODBCs)
        odbc.bFSWDelete = True
        Assert.True(odbc.bFSWDelete)
    End Sub
End Class
