' Exports a selection of work records to a semicolon-separated UTF-8 text file and then flags the
' exported rows in WRPersonWork. The host sets Callback and Properties and may call SetOptions
' before ExportData. ExportData stores the caller's object and selection so that SetFilter can
' build a filter, then reopens a forward-only record set with that filter. It writes a fixed
' 24-column header and one line per record, collecting record IDs on the way. After the file is
' closed, it runs two UPDATE statements with those IDs. Runtime errors are appended to a ".err"
' file beside the output and shown through the callback; the import members return Nothing.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.SAFCompNET

Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class TorrExp
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Host callback for message boxes and progress. ExportData calls it without a null check
    ''' outside its error paths, so it must be set before exporting.
    ''' </summary>
    Private mCallback As ISAFCallback

    ''' <summary>
    ''' Parameter bag filled with defaults by the constructor. SetOptions rewrites its FileMask, and
    ''' ExportData reads an optional "SBEProxy" entry from it.
    ''' </summary>
    Private me_Properties As ISAFParams
    ''' <summary>
    ''' Holds the caller's object while SetFilter reads its Filter, then the reopened filtered
    ''' record set that the export loop walks.
    ''' </summary>
    Private me_SAFObject As ISAFObject
    Private me_Selection As Object

    Dim TempPath As String

    Dim TempFile As String
    ''' <summary>
    ''' Filter text produced by SetFilter and passed to InitObject.
    ''' </summary>
    Dim tmpFilter  As String

    WriteOnly Property Callback() As SAFTypeLibNET.ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    Property Properties() As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Return me_Properties
        End Get
        Set(ByVal value As SAFParamsTypeLib.ISAFParams)
            me_Properties = value
        End Set
    End Property

    ''' <summary>
    ''' Never assigns its result, so it returns Nothing on every path.
    ''' </summary>
    Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
        'Export to Torr.ee
        Dim i As Integer
        Dim connect As ISAFConnect
        Dim export_errors As String = ""
        Dim me_errors, FName As String

        Dim SBEproxy As SAFSBEproxy

        Dim errore As Boolean

        Dim str_upd As String
        Dim update_exp_date As String = ""
        Dim update_exp_err_date As String = ""

        Dim stream As StreamWriter
        Dim messageForm As frmImpMessagesBase

        'must call in all functions
        On Error GoTo Importazione_ERR
        ' Set at entry and cleared just before the label, so the handler reports only when a
        ' runtime error jumped there.
        me_errors = "TorrExp.ExportData"

        'Overall progress (import process cycle is 1)
        i = 1

        FName = FileName

        ' Captured from the caller's object before me_SAFObject is replaced, and used later for
        ' the UPDATE statements.
        connect = SAFObject.SAFConnect

        If File.Exists(FName) Then
            ' Answering No returns before any file is created or changed.
            If mCallback.MsgBox(1, SStr(safStrings.str_OverwriteFile), SAFMsgBoxStyle.vbYesNo Or SAFMsgBoxStyle.vbQuestion, "", "", 0) = SAFMsgBoxResult.vbNo Then
                Exit Function
            Else
                File.Delete(FName)
            End If
        End If
    
        ' UTF8Encoding(False) writes no byte-order mark, and append False truncates any existing
        ' file.
        stream = New StreamWriter(FName, False, New UTF8Encoding(False))
        'filtro in base ai movimenti
        me_SAFObject = SAFObject
        me_Selection = Selection
    
        SetFilter()
        ' Same type and order as the caller's object, but restricted to the rows chosen by
        ' SetFilter.
        me_SAFObject = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, SAFObject.Order, tmpFilter, "", SAFRecordSetType.adOpenForwardOnly)

        'test voci
        If me_SAFObject.Count = 0 Then
            ' With no rows, the output stays empty, with not even a header line.
            stream.Close()
            mCallback.MsgBox(1, SStr(safStrings.str_NoData), SAFMsgBoxStyle.vbExclamation, "", "", 0)
            Exit Function
        End If
        mCallback.Notify(1, enuSAFNotifies.SAFCallNotifiesAddToTotal, "", me_SAFObject.Count)

        Dim testata As String 
        ' The header has 24 columns, and every row below must emit the same count in this order.
        ' Columns 19–21 and 23 are always empty.
        testata = "TÖR ID;Kande tyyp (R/M/T);Töötaja isikukood;Töötaja sünniaeg (kui IK ei ole);Töötaja perenimi (kui IK ei ole);Töötaja eesnimi (kui IK ei ole);Töötamise alguse aeg;Töötamise liik;Lepingu nr / Ametikoht (vaba tekst);Ameti kood (mitte EL töötaja);Töötamise asukoha kood (mitte EL töötaja);Töötamise lõppemise aeg;Töötamise lõpetamise alus klassifikaatorist;Töötamise peatamise esmane algus;Töötamise peatamise algus;Töötamise peatamise alus;Töötamise peatamise lõppemise aeg;Tööd võimaldava isiku märkus;Amet vabatekstina;Tööülesannete kirjeldus;Aadressi täpsustus;Riigi kood;RKA märge;Tööaja määr" 
        stream.WriteLine(testata)
    
        With me_SAFObject
            While Not me_SAFObject.EOF
                testata = ""
                ' True when the identity code is blank. Only then are birth date, surname and
                ' first name filled; otherwise columns 4–6 stay empty.
                Dim WithIK As Boolean = Trim(.Field("WRPerson.EREmployee.IdentityCode")) = ""
                ' Falls back to the person's registration code when the record's own code is
                ' blank.
                testata = ReplaceSymbols(Trim(.Field("EmplRegCode")))
                If testata = "" Then
                    testata = ReplaceSymbols(Trim(.Field("WRPerson.EmplRegCode")))
                End If
                testata = testata & ";" & ReplaceSymbols(Trim(.Field("Type")))
                testata = testata & ";" & ReplaceSymbols(Trim(.Field("WRPerson.EREmployee.IdentityCode")))

                ' Any date with a year of 1900 or earlier is written as an empty column. For
                ' example, 3 March 2024 becomes "03.03.2024".
                testata = testata & ";" & If(WithIK AndAlso Year(.Field("WRPerson.DateBirth")) > 1900, Vb6Format(.Field("WRPerson.DateBirth"), "dd.MM.yyyy"), "")
                testata = testata & ";" & ReplaceSymbols(If(WithIK, Trim(.Field("WRPerson.EREmployee.SurName")), ""))
                testata = testata & ";" & ReplaceSymbols(If(WithIK, Trim(.Field("WRPerson.EREmployee.FirstName")), ""))

                testata = testata & ";" & If(Year(.Field("WorkBeginDate")) > 1900, Vb6Format(.Field("WorkBeginDate"), "dd.MM.yyyy"), "")

                testata = testata & ";" & ReplaceSymbols(Trim(.Field("EREmplType.Code")))

                testata = testata & ";" & ReplaceSymbols(Trim(.Field("ContractNo")))

                testata = testata & ";" & ReplaceSymbols(Trim(.Field("Profession")))
                testata = testata & ";" & ReplaceSymbols(Trim(.Field("EREmplPlace.Code")))

                testata = testata & ";" & If(Year(.Field("WorkEndDate")) > 1900, Vb6Format(.Field("WorkEndDate"), "dd.MM.yyyy"), "")
                testata = testata & ";" & ReplaceSymbols(Trim(.Field("EREmploymentAct.EmplRegCode")))

                testata = testata & ";" & If(Year(.Field("FreezeFirstStart")) > 1900, Vb6Format(.Field("FreezeFirstStart"), "dd.MM.yyyy"), "")

                testata = testata & ";" & If(Year(.Field("FreezePeriodStart")) > 1900, Vb6Format(.Field("FreezePeriodStart"), "dd.MM.yyyy"), "")
                testata = testata & ";" & ReplaceSymbols(Trim(.Field("EREmplFreeze.Code")))

                testata = testata & ";" & If(Year(.Field("FreezePeriodEnd")) > 1900, Vb6Format(.Field("FreezePeriodEnd"), "dd.MM.yyyy"), "")

                testata = testata & ";" & ReplaceSymbols(Trim(.Field("EmplNote")))

                '"Amet vabatekstina;Tööülesannete kirjeldus;Aadressi täpsustus"
                testata = testata & ";"

                testata = testata & ";"

                testata = testata & ";"

                'Riigi kood
                testata = testata & ";" & ReplaceSymbols(Trim(Convert.ToString(.Field("WRPerson.CountryCode"))))
                testata = testata & ";"

                ' Not passed through ReplaceSymbols. Any comma in the formatted value becomes a
                ' dot, so "0,5" is written as "0.5".
                testata = testata & ";" & Replace(Vb6Format(CDbl(.Field("WRPersonWork.Workload")), ""), ",", ".")

                'aggiornamento flag esportati
                If Year(.Field("WorkBeginDate")) > 1900 OrElse Year(.Field("FreezePeriodStart")) > 1900 Then
                    ' Builds a comma-terminated ID list, for example "12,15,", for rows with a
                    ' begin date or a freeze start.
                    update_exp_date = update_exp_date & .Field("IDWRPersonWork") & ","
                End If

                If Year(.Field("WorkEndDate")) > 1900 OrElse Year(.Field("FreezePeriodEnd")) > 1900 Then
                    ' Builds a separate list for rows with an end date or a freeze end. A row can
                    ' appear in both lists.
                    update_exp_err_date = update_exp_err_date & .Field("IDWRPersonWork") & ","
                End If
      
                stream.WriteLine(testata)
                ' Advancing before the EOF test is what ends the loop.
                me_SAFObject.NextRec()
                mCallback.Notify(1, enuSAFNotifies.SAFCallNotifiesIncready, "", Nothing)
            End While
        End With

        stream.Close()

        ' Strips the trailing comma, so "12,15," becomes "12,15". These updates run only after the
        ' whole file was written without jumping to the handler.
        If Len(update_exp_date) > 1 Then
            update_exp_date = Left(update_exp_date, Len(update_exp_date) - 1)
            str_upd = "UPDATE WRPersonWork SET EmplExportedBegin = 1 WHERE ID IN (" & update_exp_date & ")"
            connect.ExecuteSQL(str_upd, SQLExecuteEnum.sqlExecNoRecords)
        End If

        If Len(update_exp_err_date) > 1 Then
            update_exp_err_date = Left(update_exp_err_date, Len(update_exp_err_date) - 1)
            str_upd = "UPDATE WRPersonWork SET EmplExportedEnd = 1 WHERE ID IN (" & update_exp_err_date & ")"
            connect.ExecuteSQL(str_upd, SQLExecuteEnum.sqlExecNoRecords)
        End If

        ' From here on, errors no longer jump to the handler; each remaining step simply
        ' continues.
        On Error Resume Next
        errore = False

        If Trim(export_errors) <> "" Then
            ' Opened in append mode, so each run adds a dated section to the same ".err" file.
            stream = New StreamWriter(FileName & ".err", True)
            stream.Write(vbCrLf & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & export_errors)
            stream.Close()

            If (Not mCallback Is Nothing) Then
                mCallback.Notify(&H7C, enuSAFNotifies.SAFCallNotifiesSetProgressText, " ", Nothing)
                mCallback.Notify(&H7C, enuSAFNotifies.SAFCallNotifiesSetProgressPerc, "", Nothing)

                messageForm = New frmImpMessagesBase()
                messageForm.Messages = export_errors
                messageForm.ShowDialog()
                messageForm.Dispose()
                messageForm = Nothing
            End If
        
        Else
            mCallback.MsgBox(1, SStr(safStrings.str_ExpOK), SAFMsgBoxStyle.vbInformation, "", "", 0)
    
            ' On success, when the host supplied an SBEProxy, its window is closed and its parent
            ' is asked to refresh.
            If me_Properties.Exists("SBEProxy") Then
                'operazioni sulle view
                SBEproxy = ParamsValue(me_Properties, "SBEProxy")
                SBEproxy.CmdPost("cmdWindowClose", False)
                If Not SBEproxy.Parent Is Nothing Then
                    Call SBEproxy.Parent.CmdExecute("cmdRefreshFromScript", Nothing, False)
                End If
                SBEproxy = Nothing
            End If
        
        End If

        me_errors = ""
Importazione_ERR:
        ' Taken before On Error Resume Next, which clears Err.
        If me_errors <> "" Then me_errors = me_errors & vbCrLf & Err.Description
        On Error Resume Next
        If me_errors <> "" Then
            ' Releases the output file if the error came while it was still open, before the error
            ' text is appended to the ".err" file.
            If stream IsNot Nothing Then stream.Close()
            stream = New StreamWriter(FileName & ".err", True)
            stream.Write(vbCrLf & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & me_errors & vbCrLf & Err.Description)
            stream.Close()

            If (Not mCallback Is Nothing) Then
                mCallback.Notify(&H7C, enuSAFNotifies.SAFCallNotifiesSetProgressText, " ", Nothing)
                mCallback.MsgBox(&H7C, me_errors & vbCrLf & Err.Description, SAFMsgBoxStyle.vbExclamation, "", "", 0)
            End If
        End If
  
        ' Clears the error state so it does not reach the caller.
        Err.Clear()

    End Function

    ''' <summary>
    ''' Returns True only when an object is given; for Nothing it returns the default False. It
    ''' resets FileMask with empty names and does not keep the object.
    ''' </summary>
    Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions

        'importa parametri di default

        Dim list_string As String

        Dim nomefile As String

        list_string = ""
        nomefile = ""

        me_SAFObject = SAFObject

        If me_SAFObject Is Nothing Then
        Else

            list_string = me_SAFObject.SAFType

            ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strFileMask, nomefile, nomefile)

            SetOptions = True
            me_SAFObject = Nothing

        End If

    End Function

    ''' <summary>
    ''' Defaults applied to every new instance: FileMask, Mode "Normal" and ErrResponse "Ask".
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        'verifiche preliminari per seleziona definizione
        me_Properties = VB6Helper.VB6Helper.CreateParams()

        ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strFileMask, "", "")
        ParamsValue(me_Properties, "Mode") = "Normal"
        ParamsValue(me_Properties, "ErrResponse") = "Ask"

    End Sub
    Public Sub New()
        MyBase.New
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        me_Properties = Nothing
        me_SAFObject = Nothing
    End Sub
    ''' <summary>
    ''' Drops the parameter bag and object references when the instance is finalized.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Replaces double quote, apostrophe, comma, semicolon and underscore with a space, so a value
    ''' cannot add columns and keeps its length. For example, "Smith; Jr_" becomes "Smith  Jr ".
    ''' </summary>
    Private Function ReplaceSymbols(ByVal value As String) As String
        value = Replace(value, Chr(34), " ")
        value = Replace(value, "'", " ")
        value = Replace(value, ",", " ")
        value = Replace(value, ";", " ")
        value = Replace(value, "_", " ")

        ReplaceSymbols = value

    End Function


    ''' <summary>
    ''' An array selection becomes "ID IN (3,7,9)", and a numeric one becomes "ID=5". Any other
    ''' selection is used as filter text unchanged, and Nothing falls back to the caller object's
    ''' Filter.
    ''' </summary>
    Private Sub SetFilter()
        Dim divise As String
        Dim i As Integer

        divise = ""
        If IsNothing(me_Selection) = False Then
            If IsArray(me_Selection) Then
                ' LBound and UBound let arrays with any lower bound be read. Each value is
                ' prefixed with a comma, which Mid(…, 2) then drops.
                For i = LBound(me_Selection) To UBound(me_Selection)
                    divise = divise & "," & CStr(CType(me_Selection, Array).GetValue(i))
                Next i
                tmpFilter = "ID IN (" & Mid(divise, 2) & ")"
            Else
                If IsNumeric(me_Selection) Then tmpFilter = "ID=" & CStr(me_Selection) Else tmpFilter = me_Selection
            End If
        Else
            tmpFilter = me_SAFObject.Filter
        End If

    End Sub


    ''' <summary>
    ''' Import is not supported and always yields Nothing.
    ''' </summary>
    Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return Nothing
        End Get
    End Property

    Property IsNETPlugin() As Boolean Implements ISAFImportExportNET.IsNETPlugin

    ''' <summary>
    ''' An auto-property kept apart from the "Mode" entry in Properties.
    ''' </summary>
    Property Mode() As String Implements ISAFImportExportNET.Mode

End Class
