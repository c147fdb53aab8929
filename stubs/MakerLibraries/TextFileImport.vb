' Stand-in for the maker's text file import library, which can't be had here: a dialog that
' keeps named profiles, each the text file it imports.
Imports System.Xml

Namespace Galdero_Text_File_Import_for_AMAG

    Public Class TextFileImport
        Inherits Form

        Public DefaultProfile As String

        Private ReadOnly Settings As SettingsDic = StandInSettings.Open("TextFileImport.xml")
        Private ReadOnly ProfileTextBox As New TextBox With {.Location = New Point(96, 8), .Size = New Size(320, 20), .Name = "ProfileTextBox"}
        Private ReadOnly FileTextBox As New TextBox With {.Location = New Point(96, 36), .Size = New Size(320, 20), .Name = "FileTextBox"}
        Private WithEvents SaveButton As New Button With {.Text = "Save", .Location = New Point(341, 64), .Name = "SaveButton"}

        Public Sub New()
            Text = "Text File Import Settings"
            ClientSize = New Size(424, 96)
            Controls.AddRange({New Label With {.Text = "Profile", .Location = New Point(8, 11)}, ProfileTextBox,
                               New Label With {.Text = "Text File", .Location = New Point(8, 39)}, FileTextBox, SaveButton})
        End Sub

        Public Sub LoadSettingsStarting()
            Settings.Read()
        End Sub

        Public ReadOnly Property HasDefaultProfile As Boolean
            Get
                Return Settings.Settings(XmlConvert.EncodeLocalName(DefaultProfile), Nothing) IsNot Nothing
            End Get
        End Property

        Private Sub TextFileImport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            LoadSettingsStarting()
            ProfileTextBox.Text = DefaultProfile
            FileTextBox.Text = Settings.Settings(XmlConvert.EncodeLocalName(DefaultProfile))
        End Sub

        Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click
            Settings.Settings(XmlConvert.EncodeLocalName(ProfileTextBox.Text)) = FileTextBox.Text
            Settings.Save()
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
