Imports OfficeOpenXml

Public Class StatReportTests
    Private ReadOnly Host As New TestHost
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test has its own database and its own
    ''' output file name.
    ''' </summary>
    Private ReadOnly FileName As String = TestHost.NewFile(".xlsx")

    ''' <summary>
    ''' Worked through: a05_2 gets 52 and a20_3 gets 203. Statement 3's extra 'A05_1' differs from
    ''' its copied 'a05_1' only in case, yet the failure test expects it to be reported as a
    ''' duplicate. Statement 4's six items all have the amount 1.
    ''' </summary>
    Public Sub New()
        ' Statement 1 holds every item a01_1 .. a20_3 with the amount NN * 10 + K for aNN_K;
        ' statement 2 is of another kind; statement 3 repeats an item; statement 4 holds only the
        ' six items that mark the kind.
        Host.Server.ExecuteSQL("INSERT INTO WPStatement (ID) VALUES (1), (2), (3), (4);
            WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 20), k(j) AS (SELECT 1 UNION ALL SELECT j + 1 FROM k WHERE j < 3)
            INSERT INTO WPStatmAmount (IDWPStatement, Name, AmountBase) SELECT 1, printf('a%02d_%d', i, j), i * 10 + j FROM n, k;
            INSERT INTO WPStatmAmount (IDWPStatement, Name, AmountBase) VALUES (2, 'a01_1', 5);
            INSERT INTO WPStatmAmount (IDWPStatement, Name, AmountBase) SELECT 3, Name, AmountBase FROM WPStatmAmount WHERE IDWPStatement = 1;
            INSERT INTO WPStatmAmount (IDWPStatement, Name, AmountBase) VALUES (3, 'A05_1', 1);
            INSERT INTO WPStatmAmount (IDWPStatement, Name, AmountBase) SELECT 4, Name, 1 FROM WPStatmAmount WHERE IDWPStatement = 1 AND Name IN ('a01_1', 'a01_2', 'a01_3', 'a02_1', 'a06_3', 'a20_1');")
    End Sub

    ''' <summary>
    ''' The filter "ID=n" leaves one statement in the records object; with a selection of Nothing,
    ''' the export works from that object, and SetOptions is called first, as the host does.
    ''' </summary>
    Private Sub Export(statement As Integer)
        Dim records = Host.Server.InitObject("WPStatement", "", "ID=" & statement)
        Dim plugin = Host.CreatePlugin("StatReport14622018")
        plugin.SetOptions(records, Nothing)
        plugin.ExportData(records, Nothing, FileName)
    End Sub

    <Fact>
    Public Sub ExportFillsTheAmountsIntoTheTemplate()
        Export(1)
        Assert.Equal("Export finished", Host.Messages.Single())
        Using package As New ExcelPackage(New FileInfo(FileName))
            Dim sheet = package.Workbook.Worksheets("worksheet")
            ' Column C of the first 80 template rows holds item names of the form aNN_K, and
            ' column D must receive their amounts; only 28 of the 60 stored items have a row
            ' there.
            Dim filled = Enumerable.Range(1, 80).Where(Function(r) sheet.Cells(r, 3).Text Like "a##_#").ToList()
            Assert.Equal(28, filled.Count)
            For Each row In filled
                Dim item = sheet.Cells(row, 3).Text
                ' Mid takes the two digits and Right the last one, so a row "a07_2" must hold 7 *
                ' 10 + 2 = 72.
                Assert.Equal(CInt(Mid(item, 2, 2)) * 10 + CInt(Right(item, 1)), sheet.Cells(row, 4).GetValue(Of Double)())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EachFailureIsReportedAndGivesNoFile()
        ' Statement 2 fails the kind check and statement 3 the duplicate check; both show up in
        ' message windows, which WindowTexts closes, and neither leaves an output file.
        Dim shown = TestHost.WindowTexts(Sub()
                                             Export(2)
                                             Export(3)
                                         End Sub)
        Assert.Equal({"Wrong report selected, structure is invalid", "Duplicate rows in report - 'A05_1'. Each row should be with unique name."}, shown)
        Assert.False(IO.File.Exists(FileName))

        ' The template must lie next to the plugin assembly; renaming it makes it missing, and
        ' Finally renames it back so later tests still find it.
        Dim template = Path.Combine(Path.GetDirectoryName(GetType(Mellaria.SAF.SAFTorrImpExpNET.DefaultPlugin).Assembly.Location), "StatReportTemplate14622018.xlsx")
        IO.File.Move(template, template & ".away")
        Try
            shown = TestHost.WindowTexts(Sub() Export(1))
        Finally
            IO.File.Move(template & ".away", template)
        End Try
        Assert.StartsWith("Template file not found", shown.Single())
        Assert.False(IO.File.Exists(FileName))
        ' A missing template is shown only in a window, so nothing reaches the callback.
        Assert.Empty(Host.Messages)

        Export(4)
        ' Statement 4 passes the kind check but lacks a02_2, which the template asks for; the
        ' lookup error goes through the callback with class and method first, and an .err file is
        ' written in place of the report.
        Assert.StartsWith("StatReport14622018.ExportData" & vbNewLine & "The given key 'a02_2'", Host.Messages.Single())
        Assert.False(IO.File.Exists(FileName))
        Assert.True(IO.File.Exists(FileName & ".err"))
    End Sub
End Class
