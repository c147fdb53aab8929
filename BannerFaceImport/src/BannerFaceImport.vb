Imports System.IO

''' <summary>
''' The face import settings dialog. Its one setting is the Banner connection, kept in its own
''' file in the settings program's folder.
''' </summary>
Public Class BannerFaceImport

    Public Const BannerConnectionDefault As String = "Data Source=BANNER"

    Public Settings As New SettingsDic("BannerFaceImport.xml", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                                                            "Galdero Tech\Banner Interface"), False)

    Public Sub LoadSettings()
        Settings.Read()
    End Sub

    Private Sub BannerFaceImport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadSettings()
        BannerConnectionTextBox.Text = Settings.Settings("BannerConnection", BannerConnectionDefault)
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Settings.Settings("BannerConnection") = BannerConnectionTextBox.Text
        Settings.Save()
        DialogResult = DialogResult.OK
    End Sub

End Class
