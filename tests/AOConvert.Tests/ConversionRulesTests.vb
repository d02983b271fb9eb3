' The rules the conversion applies to keys and document paths, with no database.
Public Class ConversionRulesTests

    <Fact>
    Public Sub NumbertoGUID_PutsTheOldKeyInHexIntoTheFirstGroup()
        Dim conv As New AOConvertMain(False)
        Assert.Equal("{000000FF-0000-0000-0000-000000000000}", conv.gf_NumbertoGUID(255))
        Assert.Equal("{FFFFFFFF-0000-0000-0000-000000000000}", conv.gf_NumbertoGUID(&HFFFFFFFFL))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() conv.gf_NumbertoGUID(&H100000000L))
    End Sub

    <Fact>
    Public Sub GetUniversalName_KeepsUrlsAndTurnsUncPathsIntoFileUris()
        Assert.Equal("http://host/x", AOConvertMain.GetUniversalName("http://host/x"))
        Assert.Equal("file://server/share/dir/f.doc", AOConvertMain.GetUniversalName("\\server\share\dir\f.doc"))
    End Sub

End Class
