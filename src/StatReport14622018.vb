' Fills an XLSX statistics template from the amounts stored for one statement and saves it as a
' new workbook. ExportData checks the target file and the template, then requires six named amount
' rows to be present. It reads every amount row into a dictionary keyed by name and writes fixed
' cells in column D. Success and handled errors both fall into one cleanup block, which either
' reports success or appends to a ".err" file and shows the messages. The constructor seeds the
' property bag that SetOptions later updates. Callback must be set before ExportData runs.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFCompNET
Imports OfficeOpenXml
Imports System.IO

Public Class StatReport14622018
    'EXPORT TÖO
    Implements SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Set only through the Callback property. ExportData uses it without a Nothing check in the
    ''' overwrite prompt and the success message.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    Private me_Properties As SAFParamsTypeLib.ISAFParams
    Private Property SAFPluginNET_ISAFImportExportNET_Properties As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Return me_Properties
        End Get
        Set(value As SAFParamsTypeLib.ISAFParams)
            me_Properties = value
        End Set
    End Property


    Private me_SAFObject As SAFTypeLibNET.ISAFObject
    Private me_Selection
    Private TempPath As String
    Private TempFile As String
    Private tmpFilter As String

    ''' <summary>
    ''' Always returns Nothing; the outcome is shown through mCallback, or in the message window
    ''' when the report cannot be made. mCallback must be set before this is called.
    ''' </summary>
    Private Function SAFPluginNET_ISAFImportExportNET_ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData

        Dim err_out As String = ""
        Dim err_sub As String
        Dim DisplayMessages As Boolean
        Dim CMsg As frmImpMessagesBase
        Dim fileErr As StreamWriter

        Dim mISAFConnect As SAFTypeLibNET.ISAFConnect

        Dim SQLText As String
        Dim rec As ISAFObject

        Dim mISAFServer As ISAFServer

        ' Any runtime error from here on jumps to labErrHandler. This includes a name missing from
        ' vals and a failed CDbl. The jump skips the labEnd disposal of xl and wb.
        On Error GoTo labErrHandler
        err_sub = "StatReport14622018.ExportData"
        mISAFConnect = SAFObject.SAFConnect
        mISAFServer = mISAFConnect.Parent

        ' Answering No leaves without a message. Answering Yes deletes the old file before the
        ' template and data checks run.
        If File.Exists(FileName) Then
            If mCallback.MsgBox(1, SStr(safStrings.str_OverwriteFile), SAFTypeLibNET.SAFMsgBoxStyle.MsgBoxYesNo + SAFTypeLibNET.SAFMsgBoxStyle.MsgBoxQuestion, "", "", 0) = SAFTypeLibNET.SAFMsgBoxResult.MsgBoxResultNo Then
                Exit Function
            Else
                File.Delete(FileName)
            End If
        End If
        me_SAFObject = SAFObject

        'Open template
        Dim ePPexcel As ExcelPackage = Nothing
        Dim wb As ExcelWorkbook = Nothing
        Dim xl As ExcelWorksheet = Nothing

        ' The template is read from the application's own directory. It must contain a sheet named
        ' "worksheet".
        Dim sp As String = My.Application.Info.DirectoryPath & "\StatReportTemplate14622018.xlsx"

        If Not File.Exists(sp) Then
            err_out = SStr(safStrings.str_ErrTemplateFileNoFound, sp)
            GoTo labEnd
        End If


        ' The statement counts as the right report only when rec.Count is exactly six. For
        ' example, one missing name gives 5 and one repeated name gives 7, and both stop with
        ' str_ErrWrongReportSelected.
        SQLText = "select *  from wpstatmamount  where idwpstatement=" & SAFObject.Field("id") & " and name in('a01_1','a01_2','a01_3','a02_1','a06_3','a20_1')"
        rec = mISAFServer.InitObject(SQLText, "", "", "", SAFRecordSetType.Dynamic)
        If rec.Count <> 6 Then
            err_out = SStr(safStrings.str_ErrWrongReportSelected)
            GoTo labEnd
        End If


        ePPexcel = New ExcelPackage(New IO.FileInfo(sp))
        If ePPexcel Is Nothing Then
            err_out = SStr(safStrings.str_ErrCannotCreateEPPExcel)

            GoTo labEnd
        End If

        wb = ePPexcel.Workbook
        xl = wb.Worksheets("worksheet")


        'insert values to the template
        rec = mISAFServer.InitObject("select * from wpstatmamount where idwpstatement=" & SAFObject.Field("id"), "", "", "", SAFRecordSetType.Dynamic)
        ' This second query loads every amount row of the statement, not just the six checked
        ' above. Keys ignore case, so "A01_2" and "a01_2" are the same entry.
        Dim vals As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        Do While Not rec.EOF
            ' A repeated name stops the export and names the row. Because keys ignore case, two
            ' names differing only in case also count as a repeat.
            If vals.ContainsKey(Convert.ToString(rec.Field("name"))) Then
                err_out = SStr(safStrings.str_ErrDuplicateRows, Convert.ToString(rec.Field("name")))
                GoTo labEnd
            Else
                ' A null or non-numeric amountbase makes CDbl raise a runtime error, which goes to
                ' labErrHandler.
                vals.Add(Convert.ToString(rec.Field("name")), CDbl(rec.Field("amountbase")))
                rec.NextRec()
            End If
        Loop


        ' Column 4 is D, and rows follow the template layout; for example, a01_2 goes to D6 and
        ' a20_1 goes to D80. a01_1 and a02_1 are required by the earlier check but are not written
        ' here.
        With xl
            .Cells(6, 4).Value = vals("a01_2")
            .Cells(7, 4).Value = vals("a01_3")

            .Cells(9, 4).Value = vals("a02_2")
            .Cells(10, 4).Value = vals("a02_3")

            .Cells(12, 4).Value = vals("a03_2")
            .Cells(13, 4).Value = vals("a03_3")
            .Cells(14, 4).Value = vals("a04_1")

            .Cells(27, 4).Value = vals("a05_2")
            .Cells(28, 4).Value = vals("a05_3")

            .Cells(30, 4).Value = vals("a06_2")
            .Cells(31, 4).Value = vals("a06_3")

            .Cells(33, 4).Value = vals("a07_2")
            .Cells(34, 4).Value = vals("a07_3")

            .Cells(36, 4).Value = vals("a08_2")
            .Cells(37, 4).Value = vals("a08_3")


            .Cells(39, 4).Value = vals("a09_2")
            .Cells(40, 4).Value = vals("a09_3")
            .Cells(41, 4).Value = vals("a10_1")
            .Cells(44, 4).Value = vals("a11_1")
            .Cells(50, 4).Value = vals("a12_1")
            .Cells(53, 4).Value = vals("a13_1")
            .Cells(56, 4).Value = vals("a14_1")

            .Cells(59, 4).Value = vals("a15_1")
            .Cells(62, 4).Value = vals("a16_1")
            .Cells(65, 4).Value = vals("a17_1")
            .Cells(68, 4).Value = vals("a18_1")
            .Cells(77, 4).Value = vals("a19_1")
            .Cells(80, 4).Value = vals("a20_1")
        End With


        ' The result is saved to FileName, so the template file on disk is not changed.
        ePPexcel.SaveAs(New FileInfo(FileName))

' This point is reached both after a successful save and from each GoTo labEnd; an empty err_out
' means success. Resume Next keeps a failure while disposing from re-entering the handler.
labEnd: 'end of the main processing+ autoclose after errors also
        On Error Resume Next
        If xl IsNot Nothing Then
            xl.Dispose()
        End If
        If wb IsNot Nothing Then
            wb.Dispose()
        End If
        If ePPexcel IsNot Nothing Then
            ePPexcel.Dispose()
        End If

        DisplayMessages = False
        ' Errors are appended to FileName plus ".err" under a timestamped header, so repeated runs
        ' add up in the same file. The progress reset and the message dialog run only when
        ' mCallback is set.
        If Trim(err_out) <> "" Then
            fileErr = New StreamWriter(FileName & ".err", True)

            fileErr.Write(vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & err_out)
            fileErr.Close()
            If mCallback IsNot Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAFCallNotifiesSetProgressText, " ", Nothing)
                mCallback.Notify(124, enuSAFNotifies.SAFCallNotifiesSetProgressPerc, "", Nothing)

                CMsg = New frmImpMessagesBase
                CMsg.Messages = err_out
                CMsg.ShowDialog()
                CMsg.Dispose()
                CMsg = Nothing
            End If

        Else
            mCallback.MsgBox(1, SStr(safStrings.str_ExpOK), SAFTypeLibNET.SAFMsgBoxStyle.MsgBoxOKOnly + SAFTypeLibNET.SAFMsgBoxStyle.MsgBoxInformation, "", "", 0)
        End If

        ' An empty err_sub marks normal completion. Falling through into labErrHandler then does
        ' nothing except clear Err.
        err_sub = ""
labErrHandler:
        ' Taken before On Error Resume Next, which clears Err.
        If err_sub <> "" Then err_sub = err_sub & vbNewLine & Err.Description
        On Error Resume Next

        ' Runtime-error path only. It disposes the package, appends err_sub (the method name plus
        ' the error text) to the ".err" file, and shows it through mCallback when one is set.
        If err_sub <> "" Then
            If ePPexcel IsNot Nothing Then ePPexcel.Dispose()
            fileErr = New StreamWriter(FileName & ".err", True)
            fileErr.Write(vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & err_sub & vbNewLine & Err.Description)
            fileErr.Close()
            If mCallback IsNot Nothing Then mCallback.Notify(124, enuSAFNotifies.SAFCallNotifiesSetProgressText, " ", Nothing)
            If mCallback IsNot Nothing Then mCallback.MsgBox(124, err_sub & vbNewLine & Err.Description, SAFTypeLibNET.SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
        End If

        Err.Clear()
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns False without changing anything when SAFObject is Nothing. Otherwise FileMask is
    ''' rebuilt with s still empty, giving the same value the constructor set, and the result is
    ''' True.
    ''' </summary>
    Private Function SAFPluginNET_ISAFImportExportNET_SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        'non-visual#

        Dim sType As String = ""
        Dim s As String = ""
        me_SAFObject = SAFObject
        If me_SAFObject Is Nothing Then
            Exit Function
        End If

        sType = me_SAFObject.SAFType


        ServFunctions.SAFServFunctions.ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strStatReportFileMask, s, s)
        SAFPluginNET_ISAFImportExportNET_SetOptions = True

        ' The object reference is dropped again so the plugin keeps nothing between SetOptions and
        ' ExportData.
        me_SAFObject = Nothing

    End Function

    ''' <summary>
    ''' Called from the constructor, so a new instance always starts with FileMask, Mode "Normal"
    ''' and ErrResponse "Ask" in its property bag.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        me_Properties = VB6Helper.VB6Helper.CreateParams
        ServFunctions.SAFServFunctions.ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strStatReportFileMask, "", "")
        ServFunctions.SAFServFunctions.ParamsValue(me_Properties, "Mode") = "Normal"
        ServFunctions.SAFServFunctions.ParamsValue(me_Properties, "ErrResponse") = "Ask"

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        me_Properties = Nothing
        me_SAFObject = Nothing
    End Sub

    ''' <summary>
    ''' This class is registered only as an export plugin, so import returns Nothing and so does
    ''' ImportFileMask.
    ''' </summary>
    Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        ImportData = Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Write-only. The value is stored for ExportData, which shows all prompts and results through
    ''' it.
    ''' </summary>
    Public WriteOnly Property Callback As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(value As SAFTypeLibNET.ISAFCallback)
            mCallback = value
        End Set
    End Property

    Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements SAFPluginNET.ISAFImportExportNET.Mode
End Class
