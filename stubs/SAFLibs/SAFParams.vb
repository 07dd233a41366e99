' Stand-in for the host program's parameter library (SAFParamsTypeLib) and for the helpers
' (ServFunctions, VB6Helper) through which plug-ins use it.
Namespace SAFParamsTypeLib

    ''' <summary>
    ''' Named parameters in the order they were added. Each holds its value under the attribute ""
    ''' and its other attributes under their names.
    ''' </summary>
    Public Interface ISAFParams
        ReadOnly Property Names As String()
        Property Item(Name As String, Attribute As String) As Object
    End Interface

    Friend Class SAFParams
        Implements ISAFParams

        Private ReadOnly Params As New Specialized.OrderedDictionary(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Names As String() Implements ISAFParams.Names
            Get
                Return Params.Keys.Cast(Of String)().ToArray()
            End Get
        End Property

        Public Property Item(Name As String, Attribute As String) As Object Implements ISAFParams.Item
            Get
                Dim Value As Object = Nothing
                If Params.Contains(Name) Then CType(Params(Name), Dictionary(Of String, Object)).TryGetValue(Attribute, Value)
                Return Value
            End Get
            Set(Value As Object)
                If Not Params.Contains(Name) Then Params.Add(Name, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
                CType(Params(Name), Dictionary(Of String, Object))(Attribute) = Value
            End Set
        End Property
    End Class

End Namespace

Namespace ServFunctions

    Public Class SAFServFunctions
        ''' <summary>
        ''' A parameter's value, or one of its attributes; setting a name that is not there adds it.
        ''' </summary>
        Public Shared Property ParamsValue(Params As SAFParamsTypeLib.ISAFParams, Name As String, Optional Attribute As String = "") As Object
            Get
                Return Params.Item(Name, Attribute)
            End Get
            Set(Value As Object)
                Params.Item(Name, Attribute) = Value
            End Set
        End Property
    End Class

End Namespace

Namespace VB6Helper

    Public Class VB6Helper
        Public Shared Function CreateParams() As SAFParamsTypeLib.ISAFParams
            Return New SAFParamsTypeLib.SAFParams()
        End Function

        ''' <summary>
        ''' Formats as VB6's Format did: a date, or a string holding one, by date tokens in any letter
        ''' case (YYYY, MM, DD, HH, NN for minutes, SS); anything else by VB's number patterns.
        ''' </summary>
        Public Shared Function Vb6Format(Value As Object, Format As String) As String
            If TypeOf Value Is Date OrElse (TypeOf Value Is String AndAlso IsDate(Value)) Then
                Return CDate(Value).ToString(LCase(Format).Replace("m", "M").Replace("n", "m").Replace("h", "H"))
            End If
            Return Strings.Format(Value, Format)
        End Function
    End Class

End Namespace
