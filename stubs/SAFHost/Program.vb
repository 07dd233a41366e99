' Stand-in for the host program: does the host's part of an export and no more. It opens the
' SQLite database, takes the declaration record, hands the plug-in a console callback and calls
' SetOptions and ExportData.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFMetsaXMLExpNET

Public Module Program

    ''' <summary>SAFHost.exe DATABASE DECLARATION_ID OUTPUT_FILE [USER_ID]</summary>
    <STAThread>
    Public Function Main(Args As String()) As Integer
        If Args.Length < 3 Then
            Console.WriteLine("Usage: SAFHost.exe DATABASE DECLARATION_ID OUTPUT_FILE [USER_ID]")
            Return 2
        End If
        If Not IO.File.Exists(Args(0)) Then
            Console.WriteLine("No database file " & Args(0))
            Return 1
        End If
        Dim Connect As New SAFConnect(Args(0), If(Args.Length > 3, CInt(Args(3)), 1))
        Dim Declaration = Connect.Parent.InitObject("vpinvoicesmadeout", "", "", "", SAFRecordSetType.SAFRecordSetPermanent)
        Dim ID As Integer
        If Not Integer.TryParse(Args(1), ID) OrElse Not Declaration.Find("ID=" & ID, 0) Then
            Console.WriteLine("No declaration " & Args(1))
            Return 1
        End If

        Dim Plugin As ISAFImportExportNET = New SAFMetsaTeatisXMLExp()
        Plugin.Callback = New ConsoleCallback()
        If Not Plugin.SetOptions(Declaration, ID) Then Return 1
        Console.WriteLine("File mask: " & SAFServFunctions.ParamsValue(Plugin.Properties, "FileMask"))
        Plugin.ExportData(Declaration, ID, Args(2))
        Return 0
    End Function

End Module
