' Stand-in for the host program's type library (SAFTypeLibNET): the interfaces and enums through
' which a plug-in reaches the host's database and dialogs. The host itself is not here.
Namespace SAFTypeLibNET

    Public Enum SAFRecordSetType
        SAFRecordSetPermanent
    End Enum

    ''' <summary>Combined with Or, as VB's MsgBoxStyle.</summary>
    Public Enum SAFMsgBoxStyle
        OKCancel = 1
        MsgBoxYesNo = 4
        MsgBoxQuestion = 32
        MsgBoxExclamation = 48
        MsgBoxInformation = 64
    End Enum

    Public Enum SAFMsgBoxResult
        OK = 1
        Cancel = 2
        Yes = 6
        No = 7
    End Enum

    ''' <summary>Apart from these, plug-ins send the plain codes 1 and 0.</summary>
    Public Enum enuSAFNotifies
        cnotRecordCount = 10
        cnotDCIncrementNotify = 11
    End Enum

    ''' <summary>A record set on the host's database, with a current record.</summary>
    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property Field(Name As String) As Object
        Sub FirstRec()
        Sub NextRec()
        ReadOnly Property EOF As Boolean
        ReadOnly Property Count As Integer
        Function Find(Criteria As String, Start As Integer) As Boolean
        ReadOnly Property SAFType As String
        ReadOnly Property Filter As String
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFApplication
        ReadOnly Property UserID As Integer
        Function GetOption(UserID As Integer, Name As String, Table As String, DefaultValue As Object, Flag As Boolean) As Object
    End Interface

    Public Interface ISAFApplication
        Function InitObject(Source As String, Arg2 As String, Arg3 As String, Arg4 As String, RecordSetType As SAFRecordSetType) As ISAFObject
    End Interface

    ''' <summary>The host's dialogs and progress, handed to a plug-in.</summary>
    Public Interface ISAFCallback
        Function MsgBox(ID As Integer, Text As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As SAFMsgBoxResult
        ''' <summary>Asks for each parameter's value; False when cancelled.</summary>
        Function InputBox(ID As Integer, Params As SAFParamsTypeLib.ISAFParams, Style As SAFMsgBoxStyle, Title As String) As Boolean
        ''' <summary>False stops the plug-in's work.</summary>
        Function Notify(ID As Integer, Code As enuSAFNotifies, Text As String, Value As Object) As Boolean
    End Interface

End Namespace
