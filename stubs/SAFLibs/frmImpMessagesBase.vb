' Stand-in for the host program's messages dialog (SAFCompNET): shows Messages read-only and
' scrollable, with a button that closes it.
Namespace SAFCompNET

    Public Class frmImpMessagesBase
        Inherits Form

        Private ReadOnly MessagesBox As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
        Private ReadOnly CloseButton As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

        Public Sub New()
            Text = "Messages"
            Controls.Add(MessagesBox)
            Controls.Add(CloseButton)
            AcceptButton = CloseButton
        End Sub

        Public Property Messages As String
            Get
                Return MessagesBox.Text
            End Get
            Set(Value As String)
                MessagesBox.Text = Value
            End Set
        End Property
    End Class

End Namespace
