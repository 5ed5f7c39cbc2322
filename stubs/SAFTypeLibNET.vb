' Stand-in for the host program's SAFTypeLibNET library (not to be had): the enums and
' interfaces the plug-in calls, with the values its code relies on.
Namespace SAFTypeLibNET

    Public Enum SAFLanguageEnum
        saf_Eng2 = 1
        saf_Est2 = 2
        saf_Rus2 = 3
        LANG_English = saf_Eng2
        LANG_Estonian = saf_Est2
        LANG_Russian = saf_Rus2
    End Enum

    Public Enum SAFPluginTypeEnum
        ImportPlugin = 1
        ExportPlugin = 2
    End Enum

    Public Enum enuSAFNotifies
        SAFCallNotifiesSetProgressPerc = 0
        SAFCallNotifiesSetProgressText = 1
        OpenDialog
        CloseDialog
        ProcessBegin
        ProcessEnd
        SAFCallNotifiesAddToTotal
        SAFCallNotifiesIncready
    End Enum

    Public Enum SAFMsgBoxStyle
        vbOKOnly = 0
        MsgBoxOKOnly = 0
        vbYesNo = 4
        MsgBoxYesNo = 4
        vbQuestion = 32
        MsgBoxQuestion = 32
        vbExclamation = 48
        MsgBoxExclamation = 48
        vbInformation = 64
        MsgBoxInformation = 64
    End Enum

    Public Enum SAFMsgBoxResult
        vbOK = 1
        vbYes = 6
        vbNo = 7
        MsgBoxResultNo = 7
    End Enum

    Public Enum SAFRecordSetType
        adOpenForwardOnly = 0
        Dynamic = 2
    End Enum

    Public Enum SQLExecuteEnum
        sqlExecNoRecords = 128
    End Enum

    Public Interface ISAFCallback
        Sub Notify(ID As Integer, Notify As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing)
        Function MsgBox(ID As Integer, Prompt As String, Optional Style As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional Title As String = "", Optional HelpFile As String = "", Optional Context As Integer = 0) As SAFMsgBoxResult
    End Interface

    Public Interface ISAFServer
        Function InitObject(Source As String, Optional Order As String = "", Optional Filter As String = "", Optional Fields As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.Dynamic) As ISAFObject
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        Sub ExecuteSQL(SQL As String, Optional Options As SQLExecuteEnum = SQLExecuteEnum.sqlExecNoRecords)
    End Interface

    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property SAFType As String
        ReadOnly Property Order As String
        ReadOnly Property Filter As String
        ReadOnly Property Count As Integer
        ReadOnly Property EOF As Boolean
        Function Field(Name As String) As Object
        Function Find(Criteria As String) As Boolean
        Sub NextRec()
    End Interface

End Namespace
