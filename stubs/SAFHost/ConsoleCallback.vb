' Stand-in for the host program's dialogs: asks and answers on the console.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Public Class ConsoleCallback
    Implements ISAFCallback

    Private Steps As Integer
    Private StepsDone As Integer

    ''' <summary>Yes/No styles read a line: y or yes answers Yes, anything else No. Others answer OK.</summary>
    Public Function MsgBox(ID As Integer, Text As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Console.WriteLine(Text)
        If (Style And SAFMsgBoxStyle.MsgBoxYesNo) = 0 Then Return SAFMsgBoxResult.OK
        Console.Write("[y/N] ")
        Dim Answer = Console.ReadLine()
        Return If(Answer IsNot Nothing AndAlso {"y", "yes"}.Contains(Answer.Trim().ToLower()), SAFMsgBoxResult.Yes, SAFMsgBoxResult.No)
    End Function

    ''' <summary>
    ''' Reads each parameter's value in turn; a SelectOnly or mustexist one is asked again until the
    ''' answer is one of its choices. An empty line or the end of input cancels.
    ''' </summary>
    Public Function InputBox(ID As Integer, Params As ISAFParams, Style As SAFMsgBoxStyle, Title As String) As Boolean Implements ISAFCallback.InputBox
        For Each Name In Params.Names
            Dim Choices As String() = SAFServFunctions.ParamsValue(Params, Name)
            Dim MustChoose As Boolean = SAFServFunctions.ParamsValue(Params, Name, "SelectOnly") OrElse SAFServFunctions.ParamsValue(Params, Name, "mustexist")
            Do
                Console.WriteLine(Name & " (" & String.Join(", ", Choices) & "):")
                Dim Answer = Console.ReadLine()
                If String.IsNullOrEmpty(Answer) Then Return False
                If Not MustChoose OrElse Choices.Contains(Answer) Then
                    SAFServFunctions.ParamsValue(Params, Name) = Answer
                    Exit Do
                End If
            Loop
        Next
        Return True
    End Function

    Public Function Notify(ID As Integer, Code As enuSAFNotifies, Text As String, Value As Object) As Boolean Implements ISAFCallback.Notify
        Select Case Code
            Case enuSAFNotifies.cnotRecordCount
                Steps = Value
            Case enuSAFNotifies.cnotDCIncrementNotify
                StepsDone += 1
                If Text <> "" Then Console.WriteLine(Text & " (step " & StepsDone & " of " & Steps & ")")
            Case Else
                Console.WriteLine("Notify " & Code & ": " & Text)
        End Select
        Return True
    End Function

End Class
