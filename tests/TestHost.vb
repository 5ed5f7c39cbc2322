Imports System.Windows.Forms
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFServer
Imports Mellaria.SAF.SAFTorrImpExpNET

' The plugins keep their language in one global, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part for the tests: a new database, a plugin made through DefaultPlugin, and a
''' callback that records each message and answers a question with Answer.
''' </summary>
Friend Class TestHost
    Implements ISAFCallback

    Public ReadOnly Server As New SqliteServer(NewFile(".db"))
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Styles As New List(Of SAFMsgBoxStyle)
    Public Answer As SAFMsgBoxResult = SAFMsgBoxResult.vbYes

    Public Shared Function NewFile(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
    End Function

    Public Function CreatePlugin(name As String, Optional language As SAFLanguageEnum = SAFLanguageEnum.LANG_English) As ISAFImportExportNET
        Dim plugin = New DefaultPlugin().CreatePlugin(name, language)
        plugin.Callback = Me
        Return plugin
    End Function

    ''' <summary>
    ''' Runs a job and closes each message window that it opens; returns the windows' texts.
    ''' </summary>
    Public Shared Function WindowTexts(job As Action) As List(Of String)
        Dim shown As New List(Of String)
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each form In Application.OpenForms.OfType(Of frmImpMessagesBase)().ToList()
                                           shown.Add(form.Messages)
                                           form.Close()
                                       Next
                                   End Sub
            timer.Start()
            job()
        End Using
        Return shown
    End Function

    Public Function Column(table As String, field As String) As List(Of String)
        Dim result As New List(Of String)
        Dim rows = Server.InitObject(table, "ID")
        While Not rows.EOF
            result.Add(Convert.ToString(rows.Field(field)))
            rows.NextRec()
        End While
        Return result
    End Function

    Public Sub Notify(ID As Integer, Notify As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) Implements ISAFCallback.Notify
    End Sub

    Public Function MsgBox(ID As Integer, Prompt As String, Optional Style As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional Title As String = "", Optional HelpFile As String = "", Optional Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Prompt)
        Styles.Add(Style)
        Return Answer
    End Function
End Class
