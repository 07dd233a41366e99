''' <summary>
''' The plug-in's string table. SStr gives the text of a number or of a safStrings member, with the
''' arguments put into their places ({0}, {1}, ...).
''' </summary>
Public Class UIStrings

    Public Enum safStrings
        msg_OverwriteFile = 100
        msg_DontExist
        msg_Warning
        msg_Export
        msg_ExSuccess
    End Enum

    Public Shared Function SStr(ByVal ID As Integer, ByVal ParamArray Args() As Object) As String
        Dim Text As String = ""
        Select Case ID
            Case 1
                Text = "Metsateatis XML (*.xml)|*.XML"
            Case 22
                Text = "Partner {0} has no registry code."
            Case safStrings.msg_OverwriteFile
                Text = "The file already exists. Overwrite it?"
            Case safStrings.msg_DontExist
                Text = "There is no data to export."
            Case safStrings.msg_Warning
                Text = "These partners have no registry code and are left out of the declaration. Go on?"
            Case safStrings.msg_Export
                Text = "Exporting: "
            Case safStrings.msg_ExSuccess
                Text = "The export succeeded."
        End Select
        Return String.Format(Text, Args)
    End Function

End Class
