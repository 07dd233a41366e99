' Stand-in for the host program's plug-in library (SAFPluginNET): the interface through which the
' host loads an import/export plug-in.
Namespace SAFPluginNET

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As SAFTypeLibNET.ISAFCallback
        Function ExportData(SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object, FileName As String) As Object
        Function SetOptions(SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object) As Boolean
        Function ImportData(SAFConnect As SAFTypeLibNET.ISAFConnect, FileName As String) As Object
        ReadOnly Property ImportFileMask As String
        Property Properties As SAFParamsTypeLib.ISAFParams
        Property IsNETPlugin As Boolean
        Property Mode As String
    End Interface

End Namespace
