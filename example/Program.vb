Option Compare Text
' Example host: does the part of the host program (not to be had) that loads DefaultPlugin, so
' that each plugin starts as its users start it. Usage is in README.md.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFServer
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTorrImpExpNET

''' <summary>
''' Option Compare Text makes each = and Like between strings in this file ignore case, so "LIST", a
''' plugin name in any case and a reply "Y" all match; the Languages dictionary still compares its
''' keys with its own case-sensitive default.
''' </summary>
Module Program
    Private ReadOnly Languages As New Dictionary(Of String, SAFLanguageEnum) From {
        {"en", SAFLanguageEnum.LANG_English}, {"et", SAFLanguageEnum.LANG_Estonian}, {"ru", SAFLanguageEnum.LANG_Russian}}

    Function Main(args As String()) As Integer
        Dim host As New DefaultPlugin
        ' Zero is no member of the enum and stands for no language given; it goes to CreatePlugin
        ' as it is, and the plugin tests show that 0 yields the Estonian texts.
        Dim language As SAFLanguageEnum = 0
        Dim ids As String = Nothing
        ' List mode takes its options from the second argument on, the other mode from the fourth;
        ' each one is a language code or else the ids, and a later one overwrites an earlier, so
        ' "TorrExp db out.csv 1,3 en" gives ids "1,3" and English.
        For Each arg In args.Skip(If(args.FirstOrDefault() = "list", 1, 3))
            If Languages.ContainsKey(arg) Then language = Languages(arg) Else ids = arg
        Next
        If args.FirstOrDefault() = "list" Then
            For Each entry In host.PluginTypes()
                Console.WriteLine(entry.ClassName & vbTab & If(entry.PluginType = SAFPluginTypeEnum.ImportPlugin, "import", "export") & vbTab &
                                  String.Join(",", entry.SupportedSAFTypes) & vbTab & entry.Description(If(language = 0, SAFLanguageEnum.LANG_Estonian, language)))
            Next
            Return 0
        End If
        ' This check comes after the list branch, so "list" alone is enough there.
        If args.Length < 3 Then
            Console.WriteLine("usage: ExampleHost list [en|et|ru] | ExampleHost <plugin> <database> <file> [ids] [en|et|ru]")
            Return 2
        End If

        Dim plugin = host.CreatePlugin(args(0), language)
        If plugin Is Nothing Then
            Console.WriteLine("No plugin named " & args(0))
            Return 1
        End If
        ' The leading dot keeps a short name from matching the tail of a longer class name: for
        ' "torrexp", Right takes the last 8 characters, ".TorrExp", of "SAFTORRImpExpNET.TorrExp",
        ' which are equal under Option Compare Text.
        Dim info = host.PluginTypes().First(Function(t) Right(t.ClassName, Len(args(0)) + 1) = "." & args(0))
        Dim server As New SqliteServer(args(1))
        plugin.Callback = New ConsoleCallback
        ' The stub proxy and its Parent print each command the plugin sends them; the export test
        ' sets up the same pair.
        ParamsValue(plugin.Properties, "SBEProxy") = New SAFSBEproxy With {.Parent = New SAFSBEproxy}

        If info.PluginType = SAFPluginTypeEnum.ImportPlugin Then
            Console.WriteLine(plugin.ImportFileMask)
            plugin.ImportData(server, args(2))
        Else
            ' "1,3" becomes {1, 3}; a part that is not a number makes CInt throw.
            Dim selection As Integer() = If(ids Is Nothing, Nothing, ids.Split(","c).Select(Function(id) CInt(id)).ToArray())
            ' The first supported type names the table, and the same ids narrow the rows through
            ' the filter "ID IN (1,3)"; without ids, every row of that table is read.
            Dim obj = server.InitObject(info.SupportedSAFTypes.First(), "", If(ids Is Nothing, "", "ID IN (" & ids & ")"))
            plugin.SetOptions(obj, selection)
            Console.WriteLine(ParamsValue(plugin.Properties, "FileMask"))
            plugin.ExportData(obj, selection, args(2))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Prints each message; a Yes/No question is answered with y or n on standard input.
    ''' </summary>
    Private Class ConsoleCallback
        Implements ISAFCallback

        ''' <summary>
        ''' Progress and dialog notices are dropped, so only MsgBox writes anything.
        ''' </summary>
        Public Sub Notify(ID As Integer, Notify As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) Implements ISAFCallback.Notify
        End Sub

        ''' <summary>
        ''' Only the Yes/No bit of Style is tested, so vbYesNo Or vbQuestion (36) asks, while
        ''' vbExclamation (48) or vbInformation (64) just returns OK; a trimmed "y" means Yes, and
        ''' any other reply, an empty one or the end of input included, means No.
        ''' </summary>
        Public Function MsgBox(ID As Integer, Prompt As String, Optional Style As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional Title As String = "", Optional HelpFile As String = "", Optional Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine(Prompt)
            If (Style And SAFMsgBoxStyle.vbYesNo) = 0 Then Return SAFMsgBoxResult.vbOK
            Console.Write("(y/n) ")
            Return If(Trim(Console.ReadLine()) = "y", SAFMsgBoxResult.vbYes, SAFMsgBoxResult.vbNo)
        End Function
    End Class
End Module
