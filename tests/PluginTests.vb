Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTorrImpExpNET

Public Class PluginTests
    <Fact>
    Public Sub PluginTypesListsTheThreePlugins()
        ' Each entry is flattened to "class type types"; Assert.Equal compares the sequences in
        ' order, so the test also fixes the order in which the returned set lists its three
        ' entries.
        Dim entries = New DefaultPlugin().PluginTypes().Select(Function(p) p.ClassName & " " & p.PluginType.ToString() & " " & String.Join(",", p.SupportedSAFTypes))
        Assert.Equal({"SAFTORRImpExpNET.TorrImp ImportPlugin ERPerson", "SAFTORRImpExpNET.TorrExp ExportPlugin EPEmplExp",
                      "SAFTORRImpExpNET.StatReport14622018 ExportPlugin WPStatement"}, entries)
    End Sub

    <Fact>
    Public Sub CreatePluginFindsEachNameWhateverItsCase()
        Dim host As New DefaultPlugin
        ' Lookup ignores case, and a name that is no plugin class, such as "TorrImport", gives
        ' Nothing instead of throwing.
        Assert.IsType(Of TorrImp)(host.CreatePlugin("TORRIMP"))
        Assert.IsType(Of TorrExp)(host.CreatePlugin("torrexp"))
        Assert.IsType(Of StatReport14622018)(host.CreatePlugin("statreport14622018"))
        Assert.Null(host.CreatePlugin("TorrImport"))
    End Sub

    <Fact>
    Public Sub TheLanguagePassedDecidesTheTexts()
        Dim host As New DefaultPlugin
        ' English gives "file" and 0 gives the Estonian "fail"; a Russian StatReport14622018 is
        ' expected to carry the English mask, read here from Properties rather than
        ' ImportFileMask.
        Assert.Equal("TÖR file (*.csv;*.txt)|*.csv;*.txt", host.CreatePlugin("TorrImp", SAFLanguageEnum.LANG_English).ImportFileMask)
        Assert.Equal("TÖR fail (*.csv;*.txt)|*.csv;*.txt", host.CreatePlugin("TorrImp", 0).ImportFileMask)
        Assert.Equal("Stat report file (*.xlsx)|*.xlsx", host.CreatePlugin("StatReport14622018", SAFLanguageEnum.LANG_Russian).Properties("FileMask"))
    End Sub
End Class
