Imports System.Text
Imports Mellaria.SAF.SAFTypeLibNET

Public Class TorrImpTests
    ''' <summary>
    ''' Names of the first four columns, with the line end included so that a data row can follow
    ''' directly.
    ''' </summary>
    Private Const Header As String = "TÖR ID;Kande tyyp (R/M/T);Töötaja isikukood;Töötaja sünniaeg (kui IK ei ole)" & vbCrLf
    Private ReadOnly Host As New TestHost

    Public Sub New()
        ' Persons 1 to 3 are found through their employees' identity codes and start with register
        ' codes OLD1 to OLD3.
        Host.Server.ExecuteSQL("INSERT INTO EREmployee (ID, IdentityCode) VALUES (1, '38001010001'), (2, '49002020002'), (3, '50003030003');
            INSERT INTO WRPerson (ID, IDEREmployee, EmplRegCode) VALUES (1, 1, 'OLD1'), (2, 2, 'OLD2'), (3, 3, 'OLD3');")
    End Sub

    ''' <summary>
    ''' The file is written with or without a byte-order mark, and the returned .err path swaps the
    ''' last three characters, so "x.csv" becomes "x.err".
    ''' </summary>
    Private Function Import(text As String, bom As Boolean) As String
        Dim file = TestHost.NewFile(".csv")
        IO.File.WriteAllText(file, text, New UTF8Encoding(bom))
        Host.CreatePlugin("TorrImp").ImportData(Host.Server, file)
        Return Left(file, Len(file) - 3) & "err"
    End Function

    <Fact>
    Public Sub ImportSetsTheRegisterIdsOfTheNamedPersons()
        ' Only persons 1 and 3 are named, so person 2 keeps OLD2; the last row has no line end and
        ' is still read.
        Import(Header & "T100;R;38001010001;" & vbCrLf & "T300;R;50003030003;", True)
        Assert.Equal({"T100", "OLD2", "T300"}, Host.Column("WRPerson", "EmplRegCode"))
        Assert.Equal({"Import finished"}, Host.Messages)
    End Sub

    <Fact>
    Public Sub MissingPersonsGoToTheErrFileAndTheMessageWindow()
        Dim errFile As String = Nothing
        ' An unknown identity code is listed under "Missing persons:" in the .err file and in one
        ' message window, while the known row is still imported.
        Dim shown = TestHost.WindowTexts(Sub() errFile = Import(Header & "T200;R;49002020002;" & vbCrLf & "T900;R;39909090009;" & vbCrLf, False))
        Assert.Contains("Missing persons:" & vbCrLf & "39909090009" & vbCrLf, IO.File.ReadAllText(errFile))
        Assert.Contains("39909090009", shown.Single())
        Assert.Equal({"OLD1", "T200", "OLD3"}, Host.Column("WRPerson", "EmplRegCode"))
    End Sub

    <Fact>
    Public Sub TheHeaderRowChoosesTheColumns()
        ' A header without the known names still imports T100 for 38001010001; known names in
        ' swapped order are matched by name, not by position.
        Import("id;code" & vbCrLf & "T100;38001010001" & vbCrLf, False)
        Assert.Equal({"T100", "OLD2", "OLD3"}, Host.Column("WRPerson", "EmplRegCode"))
        Import("Töötaja isikukood;TÖR ID" & vbCrLf & "49002020002;T200" & vbCrLf, False)
        Assert.Equal({"T100", "T200", "OLD3"}, Host.Column("WRPerson", "EmplRegCode"))
    End Sub

    <Fact>
    Public Sub AShortRowStopsTheImportWithAnError()
        ' The one-field second row ends the import: the first row is kept, the third is not
        ' applied, one exclamation message is given and an .err file is written.
        Dim errFile = Import(Header & "T100;R;38001010001;" & vbCrLf & "T200" & vbCrLf & "T300;R;50003030003;" & vbCrLf, False)
        Assert.True(IO.File.Exists(errFile))
        Assert.Equal(SAFMsgBoxStyle.vbExclamation, Host.Styles.Single())
        Assert.Equal({"T100", "OLD2", "OLD3"}, Host.Column("WRPerson", "EmplRegCode"))
    End Sub
End Class
