' Imports TÖR registration codes into person records. ImportData reads a semicolon- or
' tab-separated file and locates the ID and personal-code columns in the header row. For each data
' row it finds the person by identity code and writes the ID to wrperson.emplregcode. Codes with
' no matching person are appended to an .err file beside the input and shown in a message form.
' User texts come from UIStrings: LoadSAFStrings must fill its table before SStr is called, and
' SStr picks the current language, falls back to English and fills %s placeholders.
Option Compare Text

Imports System.IO
Imports System.Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFCompNET

Friend Module UIStrings

    Public Enum safStrings
        str_First
        strFileMask
        strStatReportFileMask
        str_ImpMessages
        str_ImpOK
        str_ExpOK
        str_NoData
        str_NotImported
        str_ReplaceRate
        str_ErrDataError
        str_ErrInvalidTableFormat
        str_ErrInsertRecord
        str_ErrNoInvoice
        str_ErrNoCorrectRows
        str_ErrOpenFile
        str_ERRFolderDoesntExist
        str_MissingPersons
        str_OverwriteFile
        str_NotFilled
        str_DontExist
        str_ErrAdd
        str_ErrTemplateFileNoFound
        str_ErrCannotCreateEPPExcel
        str_ErrWrongReportSelected
        str_ErrDuplicateRows
        str_Last
    End Enum

    ''' <summary>
    ''' Rows are string IDs and columns are language values; any ID that LoadSAFStrings never maps
    ''' keeps Nothing in every column.
    ''' </summary>
    Private strArray(,) As String
    Public gSAFLanguage As SAFLanguageEnum

    Public Sub LoadSAFStrings()
        ' ReDim discards earlier contents, so each call rebuilds the whole table; bounds are
        ' inclusive, so str_Last also gets a row.
        ReDim strArray(safStrings.str_Last, 5)
        Map_Str(safStrings.strFileMask, "TÖR file (*%s.csv;*%s.txt)|*%s.csv;*%s.txt", "TÖR fail (*%s.csv;*%s.txt)|*%s.csv;*%s.txt")
        Map_Str(safStrings.strStatReportFileMask, "Stat report file (*%s.xlsx)|*%s.xlsx", "Palk ja tööjõud fail (*%s.xlsx)|*%s.xlsx")
        Map_Str(safStrings.str_ImpMessages, "Import messages", "Impordi tulemused")
        Map_Str(safStrings.str_ImpOK, "Import finished", "Import lõpetatud")
        Map_Str(safStrings.str_ExpOK, "Export finished", "Eksport lõpetatud")
        Map_Str(safStrings.str_NoData, "No data for export", "Eksportimiseks andmed puuduvad")
        Map_Str(safStrings.str_NotImported, "Records not imported", "Importimata kirjed")
        Map_Str(safStrings.str_ErrDataError, "Data import error: ", "Viga andmete impordil: ")
        Map_Str(safStrings.str_ErrInvalidTableFormat, "Import table in wrong format", "Imporditavad andmed on vale struktuuriga")
        Map_Str(safStrings.str_ErrInsertRecord, "Error on inserting record!", "Viga kirje lisamisel!")
        Map_Str(safStrings.str_ErrNoCorrectRows, "Import file does not contain correct records!", "Imporditav fail ei sisalda õigeid kirjeid!")
        Map_Str(safStrings.str_ErrOpenFile, "Error opening import file!", "Viga impordifaili avamisel!")
        Map_Str(safStrings.str_MissingPersons, "Missing persons:", "SAFis puuduvad isikukoodid:")
        Map_Str(safStrings.str_ERRFolderDoesntExist, "Export folder doesn't exists: %s", "Ekspordi kausta ei eksisteeri: %s")
        Map_Str(safStrings.str_OverwriteFile, "File already exists. Overwrite?", "Selline fail on juba olemas, kas kirjutada üle?")
        Map_Str(safStrings.str_ErrTemplateFileNoFound, "Template file not found - '%s'", "Makett puudub - '%s'")
        Map_Str(safStrings.str_ErrCannotCreateEPPExcel, "Cannot create EPPlus Excel object", "Ei saa tekitada EPPlus Excel objekti")
        Map_Str(safStrings.str_ErrWrongReportSelected, "Wrong report selected, structure is invalid", "Aruande struktuur on vale. Kontrollige, et oleks valitud õige aruanne.")
        Map_Str(safStrings.str_ErrDuplicateRows, "Duplicate rows in report - '%s'. Each row should be with unique name.", "Leidub mitu rida sama nimega - '%s'. Iga rida peab olema unikaalse nimega.")
        Map_Str(safStrings.str_ErrAdd, "Can not add! Missing ", " Lisamine ebaõnnestus! Puudub ")
    End Sub

    Public Function SStr(ByVal sID As UIStrings.safStrings, ByVal ParamArray Params() As Object) As String
        Dim I As Integer
        Dim j As Integer
        Dim s() As String
        SStr = ""
        ' str_First and str_Last only mark the bounds, so they and any value outside them yield an
        ' empty string.
        If sID > 0 AndAlso sID < safStrings.str_Last Then
            If gSAFLanguage >= SAFLanguageEnum.saf_Eng2 And gSAFLanguage <= SAFLanguageEnum.saf_Rus2 Then
                SStr = strArray(sID, gSAFLanguage)
            End If
            ' An unsupported language or an empty translation falls back to the English text.
            If Len(SStr) = 0 Then
                SStr = strArray(sID, SAFLanguageEnum.saf_Eng2)
            End If

            ' An empty ParamArray has UBound -1, so without arguments any %s stays in the text
            ' literally.
            If UBound(Params) >= 0 Then 'Parameters exitsts
                s = Split(SStr, "%s")
                SStr = ""
                j = UBound(Params)
                ' The loop runs to the larger of the two bounds, and each piece is followed by the
                ' parameter with the same index. Extra pieces are joined with nothing, and extra
                ' params are added at the end. Example: the file mask with ("", "") splits into
                ' five pieces, so every %s drops out, giving "TÖR file (*.csv;*.txt)|*.csv;*.txt".
                If UBound(s) > j Then
                    j = UBound(s)
                End If
                For I = 0 To j
                    If I <= UBound(s) Then
                        SStr = SStr & s(I)
                    End If
                    If I <= UBound(Params) Then SStr = SStr & Convert.ToString(Params(I))
                Next I
            End If
        Else
            SStr = ""
        End If
    End Function

    ''' <summary>
    ''' English is always stored; an empty Estonian or Russian text is replaced by the English one,
    ''' so no language column is left blank for a mapped ID.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As UIStrings.safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        strArray(sID, SAFLanguageEnum.saf_Eng2) = s_Eng
        strArray(sID, SAFLanguageEnum.saf_Est2) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFLanguageEnum.saf_Rus2) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

End Module


''' <summary>
''' Import plugin for the host: the host sets Callback and then calls ImportData with a connection
''' and a file path.
''' </summary>
Public Class TorrImp
    Implements ISAFImportExportNET

    Dim mCallback As ISAFCallback
    Dim mProperties As ISAFParams
    Dim mSAFConnect As ISAFConnect
    Dim g_Error As Boolean
    Dim g_LogOnly As Boolean
    Dim mFirstRow As Boolean
    Dim mFileRow As String
    Dim mOld As Boolean

    Private WriteOnly Property Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal Value As ISAFCallback)
            mCallback = Value
        End Set
    End Property

    Private ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ' The two empty arguments remove the %s placeholders, so the filter offers plain *.csv
            ' and *.txt.
            ImportFileMask = UIStrings.SStr(UIStrings.safStrings.strFileMask, "", "")
        End Get
    End Property

    Private Property Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal Value As ISAFParams)
            mProperties = Value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        ' Gives Properties a params object before the host assigns one.
        mProperties = Mellaria.SAF.VB6Helper.VB6Helper.CreateParams()
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' No return value is assigned, so the result is Nothing on every path. Results reach the user
    ''' through the callback, the message form and the .err file.
    ''' </summary>
    Private Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Dim ss() As String
        Dim I As Integer
        Dim J As Integer
        Dim sPersCode As String
        Dim errMsg As String
        Dim MissingPersons As String
        Dim sCaption As String
        Dim sRet As Boolean
        Dim s As String
        Dim Utf As Boolean
        Dim ErrOut As StreamWriter
        Dim obj As ISAFObject
        Dim sHeader As String
        Dim sTorId As String
        Dim PersonId As Integer
        Dim ErrorMsg As String = ""

        MissingPersons = ""
        errMsg = ""
        obj = Nothing
        sCaption = UIStrings.SStr(UIStrings.safStrings.str_ImpMessages)
        ' Any runtime error after this line jumps to LI_Exit, which logs Err.Description and still
        ' closes the reader.
        On Error GoTo LI_Exit

        'UI notify here
        If Not mCallback Is Nothing Then
            mCallback.Notify(124, enuSAFNotifies.OpenDialog, "", 12)
            mCallback.Notify(124, enuSAFNotifies.CloseDialog)
        End If
        mSAFConnect = SAFConnect
        ' Without a connection, nothing is read or logged.
        If mSAFConnect Is Nothing Then Return Nothing

        ' The True flag lets StreamReader choose the encoding from a byte order mark, with UTF-8
        ' as the default.
        Dim r As New StreamReader(FileName, True)
        Dim Lines() As String = Split(r.ReadToEnd, vbCrLf)
        Dim cnt As Integer = UBound(Lines)
        ' Only one piece after splitting on CRLF means no CRLF was found, so the file is read
        ' again as UTF-16. Utf is then set, and fields are taken as read instead of going through
        ' UTF8_Decode.
        If cnt = 0 Then
            r.Close()
            r = New StreamReader(FileName, Encoding.Unicode, True)
            Lines = Split(r.ReadToEnd, vbCrLf)
            cnt = UBound(Lines)
            Utf = True
        End If
        If Not mCallback Is Nothing Then
            mCallback.Notify(124, enuSAFNotifies.OpenDialog, "", cnt + 2)
            mCallback.Notify(124, enuSAFNotifies.CloseDialog)
        End If
        Dim Idx_Pers As Integer = -1, Idx_TorId As Integer = -1
        ' cnt is the upper bound of Lines, so the piece after the last CRLF is read too. Blank
        ' rows, such as the empty piece after a final line break, are skipped.
        For I = 0 To cnt
            If I = 0 Then
                mFirstRow = True
            Else
                mFirstRow = False
            End If
            mFileRow = Trim(Lines(I))
            ' A blank first row is still treated as the header; no names match, so the column
            ' defaults below apply.
            If mFileRow = "" And Not mFirstRow Then Continue For

            ss = Split(mFileRow, ";")
            ' UBound 0 means the row has no semicolon, so a tab is tried; each row picks its
            ' separator on its own.
            If UBound(ss) = 0 Then
                ss = Split(mFileRow, vbTab)
            End If
            If mFirstRow Then
                'first row
                For J = 0 To UBound(ss)
                    If Utf Then
                        sHeader = Trim(ss(J))
                    Else
                        sHeader = Trim(UTF8_Decode(ss(J)))
                    End If
                    ' Option Compare Text makes these header matches ignore case.
                    If sHeader = "TÖR ID" Then
                        Idx_TorId = J
                    ElseIf sHeader = "Töötaja isikukood" Then
                        Idx_Pers = J
                    End If
                    If Idx_TorId > -1 And Idx_Pers > -1 Then Exit For
                Next
                ' Columns not found in the header fall back to fixed positions: ID in column 0 and
                ' personal code in column 1.
                If Idx_TorId = -1 Then Idx_TorId = 0
                If Idx_Pers = -1 Then Idx_Pers = 1
                mCallback.Notify(124, enuSAFNotifies.CloseDialog)
            Else
                If Utf Then
                    ' A row with fewer fields than the larger column index raises an error here
                    ' and ends the loop through LI_Exit.
                    sTorId = Trim(ss(Idx_TorId))
                    sPersCode = Trim(ss(Idx_Pers))
                Else
                    sTorId = Trim(UTF8_Decode(ss(Idx_TorId)))
                    sPersCode = Trim(UTF8_Decode(ss(Idx_Pers)))
                End If

                ' The lookup object is created once, on the first data row, and Find reuses it for
                ' every later row.
                If obj Is Nothing Then obj = mSAFConnect.Parent.InitObject("select p.id, e.identitycode from wrperson p inner join eremployee e on e.id=p.ideremployee")
                ' Single quotes are doubled so that a code containing one stays inside the quoted
                ' literal.
                If obj.Find("identitycode='" & Replace(sPersCode, "'", "''") & "'") Then
                    PersonId = obj.Field("id")
                    ' PersonId is an Integer, so it is appended to the statement without quotes.
                    mSAFConnect.ExecuteSQL("update wrperson set emplregcode='" & Replace(sTorId, "'", "''") & "' where id=" & PersonId)
                Else
                    ' Each unmatched code goes on its own line, so repeated codes are listed
                    ' again.
                    MissingPersons = MissingPersons & sPersCode & vbCrLf
                End If

                mCallback.Notify(124, enuSAFNotifies.CloseDialog)
            End If

        Next I

        ' A non-empty list decides which branch below runs: the success message or the error log
        ' and form.
        If MissingPersons <> "" Then ErrorMsg = UIStrings.SStr(UIStrings.safStrings.str_MissingPersons) & vbCrLf & MissingPersons

        sRet = True

        errMsg = ErrorMsg

        If Trim(ErrorMsg) = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.ProcessBegin, " ")
                mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ImpOK), SAFMsgBoxStyle.vbInformation)
            End If
        Else
            ' Dropping the last three characters and adding "err" turns data.csv into data.err.
            ' The True flag appends, so entries from earlier runs are kept.
            ErrOut = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err", True)
            ErrOut.Write(vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & errMsg & vbNewLine & Err.Description)
            ErrOut.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.ProcessBegin, " ")
                mCallback.Notify(124, enuSAFNotifies.ProcessEnd)
                Dim form As New frmImpMessagesBase
                form.Messages = ErrorMsg
                form.ShowDialog()
                form.Dispose()
                form = Nothing
            End If
        End If

        ' Cleared so that, when control falls through to LI_Exit, the missing-person list is not
        ' logged a second time.
        errMsg = ""

' Reached by falling through and by an error jump. On the normal path no error is pending, so s is
' empty and nothing more is written.
LI_Exit:
        'Now exit
        s = Err.Description
        ' Resume Next keeps logging and cleanup going even if a step fails, for example when r was
        ' never opened.
        On Error Resume Next
        If errMsg <> "" Or s <> "" Then
            ErrOut = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err", True)
            ErrOut.Write(vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & errMsg & vbNewLine & s)
            ErrOut.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.ProcessBegin, " ")
                mCallback.MsgBox(124, errMsg & vbNewLine & s, SAFMsgBoxStyle.vbExclamation)
            End If
        End If
        On Error Resume Next
        ' Clearing Err keeps this import's error from showing up in the caller's Err state.
        Err.Clear()
        r.Close()
        r = Nothing
        ErrOut = Nothing

    End Function

    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Return Nothing
    End Function

    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions

    End Function

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin
    Public Property Mode As String Implements ISAFImportExportNET.Mode
End Class
