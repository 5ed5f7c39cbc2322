' Stand-ins for the host program's SAFParamsTypeLib, VB6Helper and ServFunctions libraries
' (not to be had): a parameter set by name and the helper functions the plug-in calls.
Imports System.Text
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFParamsTypeLib
    Public Interface ISAFParams
        Function Exists(Name As String) As Boolean
        Default Property Value(Name As String) As Object
    End Interface
End Namespace

Namespace VB6Helper
    Public Module VB6Helper
        Private Class SAFParams
            Implements ISAFParams
            Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

            Public Function Exists(Name As String) As Boolean Implements ISAFParams.Exists
                Return mValues.ContainsKey(Name)
            End Function

            Default Public Property Value(Name As String) As Object Implements ISAFParams.Value
                Get
                    Dim v As Object = Nothing
                    mValues.TryGetValue(Name, v)
                    Return v
                End Get
                Set(v As Object)
                    mValues(Name) = v
                End Set
            End Property
        End Class

        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function
    End Module
End Namespace

Namespace ServFunctions
    Public Module SAFServFunctions
        Public Property ParamsValue(Params As ISAFParams, Name As String) As Object
            Get
                Return Params(Name)
            End Get
            Set(v As Object)
                Params(Name) = v
            End Set
        End Property

        Public Function Vb6Format(Value As Object, Style As String) As String
            Return Strings.Format(Value, Style)
        End Function

        ''' <summary>
        ''' Text whose characters are the bytes of UTF-8 becomes the text they encode; other text
        ''' (a character above 255, or bytes that are not valid UTF-8) comes back unchanged.
        ''' </summary>
        Public Function UTF8_Decode(Text As String) As String
            If Text.Any(Function(c) AscW(c) > 255) Then Return Text
            Try
                Return New UTF8Encoding(False, True).GetString(Text.Select(Function(c) CByte(AscW(c))).ToArray())
            Catch ex As DecoderFallbackException
                Return Text
            End Try
        End Function
    End Module
End Namespace
