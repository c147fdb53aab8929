' Stand-in for the maker's licence library (Register), which can't be had here: the licence
' dialog and the licence check that the settings program calls. It makes no key, so only a
' licence signed by the maker's key, verified by Banner_Face_Import.AppLicense, is ever kept.
Namespace Register

    ''' <summary>
    ''' The licence dialog: a pasted licence is kept only when AppLicense verifies it.
    ''' </summary>
    Public Class Register
        Inherits Form

        Public GalderoLicense As New GalderoLicense

        Private ReadOnly Settings As SettingsDic = StandInSettings.Open("Licenses.xml")
        Private ReadOnly LicenseTextBox As New TextBox With {.Multiline = True, .Location = New Point(8, 8), .Size = New Size(420, 200),
                                                             .ScrollBars = ScrollBars.Vertical, .Name = "LicenseTextBox"}
        Private WithEvents OKButton As New Button With {.Text = "OK", .Location = New Point(353, 216), .Name = "OKButton"}

        Public Sub New()
            Text = "Manage Licenses"
            ClientSize = New Size(436, 248)
            Controls.AddRange({LicenseTextBox, OKButton})
        End Sub

        ''' <summary>
        ''' Reads the kept licences, one a line, into GalderoLicense.
        ''' </summary>
        Public Sub LoadSettings()
            Settings.Read()
            GalderoLicense.Licenses = Settings.Settings("Licenses").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList
        End Sub

        Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
            Dim Check As New AppLicense("")
            Dim Pasted As String = LicenseTextBox.Text.Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "").Replace("-", "")
            If Check.VerifySignedLicense(Pasted) AndAlso CStr(Check.License("Product")) <> "" Then
                LoadSettings()
                If Not GalderoLicense.Licenses.Contains(Pasted) Then GalderoLicense.Licenses.Add(Pasted)
                Settings.Settings("Licenses") = String.Join(vbLf, GalderoLicense.Licenses)
                Settings.Save()
                DialogResult = DialogResult.OK
            Else
                MsgBox("Invalid license.", MsgBoxStyle.Exclamation)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Answers whether a kept licence covers a product.
    ''' </summary>
    Public Class GalderoLicense

        Public Enum Codes
            TextFileImport
            BannerFaceImport
            ErrorEmailer
        End Enum

        Public Enum HasLicenseOptions
            Locked
            Trial
        End Enum

        Public Licenses As New List(Of String)

        ''' <summary>
        ''' True for a kept licence that AppLicense accepts for the product; Locked also refuses
        ''' one that expires by date or by session minutes. N is not used.
        ''' </summary>
        Public Function HasLicense(Code As Codes, Options As HasLicenseOptions, N As Integer) As Boolean
            For Each License In Licenses
                Dim Check As New AppLicense(Code.ToString)
                If Check.CheckLicense(License, False) AndAlso
                        (Options = HasLicenseOptions.Trial OrElse
                         Not (Check.License.ContainsKey("Expire Date") OrElse Check.License.ContainsKey("Session Minutes Allowed"))) Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Namespace
