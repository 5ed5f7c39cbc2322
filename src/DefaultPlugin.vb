' Registers three import/export plugin classes with the host and builds them on request. The
' constructor loads the UI strings first. CreatePlugin records the caller's language in
' gSAFLanguage and then returns a new instance chosen by short class name. PluginTypes tells the
' host each class's full name, its import or export role, the host object type it works on, and a
' description in each language. The short names matched in CreatePlugin must stay in step with the
' part after the namespace in each ClassName.
Option Compare Text
Option Strict Off
Option Explicit On

Public Class DefaultPlugin
    Implements Mellaria.SAF.SAFPluginNET.ISAFPluginNET

    Public Sub New()
        ' Loaded before any plugin is created, so the SStr lookups those plugins make have their
        ' strings ready.
        UIStrings.LoadSAFStrings()
    End Sub


    Function CreatePlugin(Name As String, Optional Language As SAFTypeLibNET.SAFLanguageEnum = SAFTypeLibNET.SAFLanguageEnum.LANG_Estonian) As SAFPluginNET.ISAFImportExportNET Implements SAFPluginNET.ISAFPluginNET.CreatePlugin
        ' Zero means no language was given and is treated as Estonian. gSAFLanguage is overwritten
        ' on every call, so the most recent CreatePlugin call decides the language.
        If Language = 0 Then
            gSAFLanguage = SAFTypeLibNET.SAFLanguageEnum.LANG_Estonian
        Else
            gSAFLanguage = Language
        End If

        Dim Plugin As SAFPluginNET.ISAFImportExportNET = Nothing

        ' Option Compare Text makes these matches case-insensitive, so "torrexp" also selects
        ' TorrExp. Any other name falls to Case Else and returns Nothing, so callers must check
        ' the result.
        Select Case Name
            Case "TorrImp"
                Plugin = New TorrImp
            Case "TorrExp"
                Plugin = New TorrExp
            Case "StatReport14622018"
                Plugin = New StatReport14622018
            Case Else
        End Select
        Return Plugin
    End Function

    ''' <summary>
    ''' A new set is built on each call. Only the first two entries set ClassToReplace. The third
    ''' entry, StatReport14622018, leaves it at its default.
    ''' </summary>
    Function PluginTypes() As HashSet(Of SAFPluginNET.IPluginTypeInfoNET) Implements SAFPluginNET.ISAFPluginNET.PluginTypes
        PluginTypes = New HashSet(Of SAFPluginNET.IPluginTypeInfoNET)
        Dim p As SAFPluginNET.IPluginTypeInfoNET
        p = New SAFPluginNET.PluginTypeInfoNET
        With p
            .ClassName = "SAFTORRImpExpNET.TorrImp"
            .ClassToReplace = "SAFTorrImp.TorrImp"
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.ImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("ERPerson")
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_Estonian, "SAF TÖR import (CSV)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_Russian, "SAF TÖR import (CSV)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_English, "SAF TÖR import (CSV)")
        End With
        PluginTypes.Add(p)

        p = New SAFPluginNET.PluginTypeInfoNET
        With p
            .ClassName = "SAFTORRImpExpNET.TorrExp"
            .ClassToReplace = "SAFTorrImp.TorrExp"
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.ExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("EPEmplExp")
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_Estonian, "SAF TÖR eksport (CSV)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_Russian, "SAF TÖR eksport (CSV)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_English, "SAF TÖR export (CSV)")
        End With
        PluginTypes.Add(p)

        p = New SAFPluginNET.PluginTypeInfoNET
        With p
            .ClassName = "SAFTORRImpExpNET.StatReport14622018"
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.ExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("WPStatement")
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_Estonian, "Palk ja tööjõud (14622018) eksport (XLSX)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_Russian, "Palk ja tööjõud (14622018) eksport (XLSX)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.LANG_English, "Salary and employees (14622018) export (XLSX)")
        End With
        PluginTypes.Add(p)

    End Function
End Class
