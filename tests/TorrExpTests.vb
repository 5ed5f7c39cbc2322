Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFServer
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions

Public Class TorrExpTests
    Private ReadOnly Host As New TestHost
    ''' <summary>
    ''' Each test gets a fresh database from its own TestHost and a fresh output path.
    ''' </summary>
    Private ReadOnly FileName As String = TestHost.NewFile(".csv")

    Public Sub New()
        ' In SQL, 'a,b""c''d_e' stores a,b"c'd_e, and ContractNo 'L-1;a' holds the separator; the
        ' expected lines show each of these characters turned into a space. The second employee's
        ' empty identity code makes her record carry a birth date and names, and work rows 11, 12
        ' and 13 hold workloads 1, 0.5 and 0.25.
        Host.Server.ExecuteSQL("INSERT INTO EREmployee (ID, IdentityCode, SurName, FirstName) VALUES (1, '38001010001', 'Tamm', 'Jaan'), (2, '', 'Kask', 'Mari');
            INSERT INTO WRPerson (ID, IDEREmployee, EmplRegCode, DateBirth, CountryCode) VALUES (1, 1, 'P1', '1980-01-01', 'EE'), (2, 2, 'P2', '1985-05-06', 'LV');
            INSERT INTO WRPersonWork (ID, IDWRPerson, Workload) VALUES (11, 1, 1), (12, 2, 0.5), (13, 1, 0.25);
            INSERT INTO EREmplType (ID, Code) VALUES (1, 'TL');
            INSERT INTO EREmplPlace (ID, Code) VALUES (1, '0784');
            INSERT INTO EREmploymentAct (ID, EmplRegCode) VALUES (1, 'TLS88');
            INSERT INTO EREmplFreeze (ID, Code) VALUES (1, 'LAPS');
            INSERT INTO EPEmplExp (ID, EmplRegCode, Type, IDWRPerson, WorkBeginDate, IDEREmplType, ContractNo, Profession, IDEREmplPlace, EmplNote, IDWRPersonWork)
                VALUES (1, 'T1', 'R', 1, '2020-01-15', 1, 'L-1;a', '2411', 1, 'a,b""c''d_e', 11);
            INSERT INTO EPEmplExp (ID, Type, IDWRPerson, WorkEndDate, IDEREmploymentAct, FreezePeriodStart, IDEREmplFreeze, FreezePeriodEnd, IDWRPersonWork)
                VALUES (2, 'M', 2, '2021-03-31', 1, '2022-01-01', 1, '2022-06-30', 12);
            INSERT INTO EPEmplExp (ID, Type, IDWRPerson, IDWRPersonWork) VALUES (3, 'T', 1, 13);")
    End Sub

    ''' <summary>
    ''' The selection goes to both SetOptions and ExportData, and the header line is dropped from
    ''' the result; the filter narrows the records object before the selection applies.
    ''' </summary>
    Private Function Export(selection As Object, Optional filter As String = "") As String()
        Dim plugin = Host.CreatePlugin("TorrExp")
        Dim records = Host.Server.InitObject("EPEmplExp", "ID", filter)
        plugin.SetOptions(records, selection)
        plugin.ExportData(records, selection, FileName)
        Return IO.File.ReadAllLines(FileName).Skip(1).ToArray()
    End Function

    <Fact>
    Public Sub ExportWritesOneLineARecordAndFlagsTheWork()
        Dim plugin = Host.CreatePlugin("TorrExp")
        ' Only this test sets the proxy, and the console is redirected around the export so that
        ' the proxy's printed commands can be compared; Finally restores the console for later
        ' tests.
        ParamsValue(plugin.Properties, "SBEProxy") = New SAFSBEproxy With {.Parent = New SAFSBEproxy}
        Dim console As New StringWriter, standard = System.Console.Out
        System.Console.SetOut(console)
        Try
            plugin.ExportData(Host.Server.InitObject("EPEmplExp", "ID"), Nothing, FileName)
        Finally
            System.Console.SetOut(standard)
        End Try

        Dim lines = IO.File.ReadAllLines(FileName)
        Assert.Equal("TÖR ID;Kande tyyp (R/M/T);Töötaja isikukood", String.Join(";", lines(0).Split(";"c).Take(3)))
        Assert.Equal(24, lines(0).Split(";"c).Length)
        ' Worked through: record 1 takes its own T1, writes dates as dd.MM.yyyy (2020-01-15
        ' becomes 15.01.2020) and takes codes from the linked rows. Record 2 has no EmplRegCode
        ' and gets its person's P2, with a birth date and names where the identity code is empty.
        ' Record 3 gets P1. The last column is the workload, written with a dot, as in 0.5.
        Assert.Equal({"T1;R;38001010001;;;;15.01.2020;TL;L-1 a;2411;0784;;;;;;;a b c d e;;;;EE;;1",
                      "P2;M;;06.05.1985;Kask;Mari;;;;;;31.03.2021;TLS88;;01.01.2022;LAPS;30.06.2022;;;;;LV;;0.5",
                      "P1;T;38001010001;;;;;;;;;;;;;;;;;;;EE;;0.25"}, lines.Skip(1))
        ' 0xEF is the first byte of a UTF-8 byte-order mark, so the file must be written without
        ' one.
        Assert.NotEqual(&HEF, IO.File.ReadAllBytes(FileName)(0))
        ' Read in ID order 11, 12, 13: the R record's work row gets the begin flag, the M record's
        ' row gets both flags, and the T record's row gets neither.
        Assert.Equal({"1", "1", "0"}, Host.Column("WRPersonWork", "EmplExportedBegin"))
        Assert.Equal({"0", "1", "0"}, Host.Column("WRPersonWork", "EmplExportedEnd"))
        Assert.Equal({"Export finished"}, Host.Messages)
        ' CR is stripped so the comparison holds whatever line end Console writes.
        Assert.Equal("CmdPost cmdWindowClose" & vbLf & "CmdExecute cmdRefreshFromScript" & vbLf, console.ToString().Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub ARuntimeErrorIsReportedAndKeepsTheLinesWritten()
        ' The table is rebuilt so that Workload can be NULL; work 13 gets NULL, so the third
        ' record fails to convert it after two lines have been written.
        Host.Server.ExecuteSQL("DROP TABLE WRPersonWork; CREATE TABLE WRPersonWork (ID INTEGER PRIMARY KEY, IDWRPerson INTEGER, Workload REAL);
            INSERT INTO WRPersonWork (ID, IDWRPerson, Workload) VALUES (11, 1, 1), (12, 2, 0.5), (13, 1, NULL);")
        Assert.Equal({"T1", "P2"}, Export(Nothing).Select(Function(l) l.Split(";"c)(0)))
        ' The error text starts with class and method on a line of their own, comes as an
        ' exclamation box, and is also kept in an .err file beside the output.
        Assert.StartsWith("TorrExp.ExportData" & vbCrLf & "Conversion from type 'DBNull'", Host.Messages.Single())
        Assert.Equal(SAFMsgBoxStyle.vbExclamation, Host.Styles.Single())
        Assert.True(IO.File.Exists(FileName & ".err"))
    End Sub

    <Fact>
    Public Sub TheSelectionDecidesTheRecords()
        ' A selection can be an array of IDs, a single ID or a filter text; with Nothing, the
        ' records object's own filter "ID<3" decides.
        Assert.Equal({"T1", "P1"}, Export(New Integer() {1, 3}).Select(Function(l) l.Split(";"c)(0)))
        Assert.Equal({"P2"}, Export(2).Select(Function(l) l.Split(";"c)(0)))
        Assert.Equal({"P1"}, Export("Type='T'").Select(Function(l) l.Split(";"c)(0)))
        Assert.Equal({"T1", "P2"}, Export(Nothing, "ID<3").Select(Function(l) l.Split(";"c)(0)))
    End Sub

    <Fact>
    Public Sub NoRecordLeavesAnEmptyFileAndAnAnswerNoKeepsAnExistingOne()
        ' A selection with no match still creates the file, left empty, and reports that there is
        ' no data.
        Assert.Empty(Export(99))
        Assert.Equal(0, New FileInfo(FileName).Length)
        Assert.Equal("No data for export", Host.Messages.Last())

        IO.File.WriteAllText(FileName, "kept")
        ' With an existing file the plugin asks before overwriting, and the answer No leaves the
        ' old text as it was.
        Host.Answer = SAFMsgBoxResult.vbNo
        Host.CreatePlugin("TorrExp").ExportData(Host.Server.InitObject("EPEmplExp"), Nothing, FileName)
        Assert.Equal("kept", IO.File.ReadAllText(FileName))
        Assert.Equal("File already exists. Overwrite?", Host.Messages.Last())
    End Sub
End Class
