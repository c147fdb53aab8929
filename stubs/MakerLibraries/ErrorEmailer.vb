' Stand-in for the maker's error emailer library, which can't be had here: a dialog that keeps
' the mail server and the recipient that errors are sent to.
Namespace Error_Emailer

    Public Class ErrorEmailer
        Inherits Form

        Private ReadOnly Settings As SettingsDic = StandInSettings.Open("ErrorEmailer.xml")
        Private ReadOnly MailServerTextBox As New TextBox With {.Location = New Point(96, 8), .Size = New Size(320, 20), .Name = "MailServerTextBox"}
        Private ReadOnly RecipientTextBox As New TextBox With {.Location = New Point(96, 36), .Size = New Size(320, 20), .Name = "RecipientTextBox"}
        Private WithEvents SaveButton As New Button With {.Text = "Save", .Location = New Point(341, 64), .Name = "SaveButton"}

        Public Sub New()
            Text = "Error Emailer Settings"
            ClientSize = New Size(424, 96)
            Controls.AddRange({New Label With {.Text = "Mail Server", .Location = New Point(8, 11)}, MailServerTextBox,
                               New Label With {.Text = "Recipient", .Location = New Point(8, 39)}, RecipientTextBox, SaveButton})
        End Sub

        Public Function IsConfigured() As Boolean
            Settings.Read()
            Return Settings.Settings("MailServer") <> "" AndAlso Settings.Settings("Recipient") <> ""
        End Function

        Private Sub ErrorEmailer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            Settings.Read()
            MailServerTextBox.Text = Settings.Settings("MailServer")
            RecipientTextBox.Text = Settings.Settings("Recipient")
        End Sub

        Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click
            Settings.Settings("MailServer") = MailServerTextBox.Text
            Settings.Settings("Recipient") = RecipientTextBox.Text
            Settings.Save()
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
