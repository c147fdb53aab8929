Imports System.ServiceModel
Imports System.ServiceProcess
Imports Register
Imports BannerShared
Imports IPCShared
Public Class BannerSettings

    Private IPCServiceHost As ServiceHost
    Private ServiceChannel As IServiceContract

    ''' <summary>
    ''' Opens the settings endpoint so the service can call back into this app. It runs on a
    ''' thread-pool thread, so Load does not wait for Open. A failure is logged in red.
    ''' </summary>
    Private Sub IPCServiceHostWorker()
        Try
            IPCServiceHost = New ServiceHost(GetType(IPCSettings))
            IPCServiceHost.AddServiceEndpoint(GetType(ISettingsContract), IPCBinding, IPCSettingsEndpointAddress.Uri)
            IPCServiceHost.Open()
        Catch ex As Exception
            Log(ex.Message, True)
        End Try
    End Sub

    Private Loaded As Boolean
    Private Sub BannerSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text += " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor
        ' Nothing waits for the host to open. It may not be listening yet when the service is told
        ' at startup that the settings app has started.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf IPCServiceHostWorker)

        LoadSettings()
        GetServiceStatus()
        ServiceChannelSettingsAppStarted()
        Loaded = True
    End Sub

    Private Delegate Sub LogDelegate(What As String, Alarm As Boolean)
    ''' <summary>
    ''' Callable from any thread. Off the UI thread it re-posts itself with BeginInvoke and returns
    ''' without waiting. Any error is swallowed, so logging never throws into the caller.
    ''' </summary>
    Public Sub Log(What As String, Optional Alarm As Boolean = False)
        Try
            If LogRTF.InvokeRequired Then
                LogRTF.BeginInvoke(New LogDelegate(AddressOf Log), New Object() {What, Alarm})
            Else
                ' A failed channel call whose message contains this text is shown as the service
                ' not being running.
                If What.Contains("no endpoint listening") Then
                    What = "Service is not running"
                End If
                ' Past 500,000 characters the whole log is cleared, not trimmed.
                If LogRTF.TextLength > 500000 Then
                    LogRTF.Clear()
                End If

                ' The caret is moved to the end before the colour is set, so the colour applies
                ' only to the appended line.
                LogRTF.SelectionStart = LogRTF.TextLength
                LogRTF.SelectionColor = If(Alarm, Color.Red, Color.Black)
                LogRTF.AppendText(What & vbNewLine)
                LogRTF.ScrollToCaret()

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets each feature label to "No License", "Configured" or "Not Configured". These checks pass
    ''' the Locked option, while the settings buttons pass Trial.
    ''' </summary>
    Private Sub ShowConfiguredStatus()
        'Text File Import
        If RegisterShared.GalderoLicense.HasLicense(Register.GalderoLicense.Codes.TextFileImport, Register.GalderoLicense.HasLicenseOptions.Locked, 0) Then

            Using TextFileImport As New Galdero_Text_File_Import_for_AMAG.TextFileImport
                TextFileImport.DefaultProfile = "Banner"
                TextFileImport.LoadSettingsStarting()
                If TextFileImport.HasDefaultProfile Then
                    TextFileImportConfiguredLabel.Text = "Configured"
                    TextFileImportConfiguredLabel.ForeColor = Color.DarkGreen
                Else
                    TextFileImportConfiguredLabel.Text = "Not Configured"
                    TextFileImportConfiguredLabel.ForeColor = Color.Red
                End If
            End Using
        Else
            TextFileImportConfiguredLabel.Text = "No License"
            TextFileImportConfiguredLabel.ForeColor = Color.Red
        End If

        'Face Importing
        If RegisterShared.GalderoLicense.HasLicense(Register.GalderoLicense.Codes.BannerFaceImport, Register.GalderoLicense.HasLicenseOptions.Locked, 0) Then

            Using BannerFaceImport As New Banner_Face_Import.BannerFaceImport
                BannerFaceImport.LoadSettings()
                Dim Connection As String = BannerFaceImport.Settings.Settings("BannerConnection", BannerFaceImport.BannerConnectionDefault)
                ' Face import counts as configured only when BannerConnection differs from its
                ' default. An unset value reads back as the default.
                If Connection <> BannerFaceImport.BannerConnectionDefault Then
                    FaceImportConfiguredLabel.Text = "Configured"
                    FaceImportConfiguredLabel.ForeColor = Color.DarkGreen
                Else
                    FaceImportConfiguredLabel.Text = "Not Configured"
                    FaceImportConfiguredLabel.ForeColor = Color.Red
                End If
            End Using
        Else
            FaceImportConfiguredLabel.Text = "No License"
            FaceImportConfiguredLabel.ForeColor = Color.Red
        End If

        'Error Emailer
        If RegisterShared.GalderoLicense.HasLicense(Register.GalderoLicense.Codes.ErrorEmailer, Register.GalderoLicense.HasLicenseOptions.Locked, 0) Then

            Using ErrorEmailer As New Error_Emailer.ErrorEmailer
                If ErrorEmailer.IsConfigured() Then
                    ErrorEmailerConfiguredLabel.Text = "Configured"
                    ErrorEmailerConfiguredLabel.ForeColor = Color.DarkGreen
                Else
                    ErrorEmailerConfiguredLabel.Text = "Not Configured"
                    ErrorEmailerConfiguredLabel.ForeColor = Color.Red
                End If
            End Using
        Else
            ErrorEmailerConfiguredLabel.Text = "No License"
            ErrorEmailerConfiguredLabel.ForeColor = Color.Red
        End If

    End Sub

    Private Sub TextFileImportSettingsButton_Click(sender As Object, e As EventArgs) Handles TextFileImportSettingsButton.Click
        Try
            ' Without a licence the dialog is skipped, but settings are still reloaded here and in
            ' the service.
            If RegisterShared.GalderoLicense.HasLicense(Register.GalderoLicense.Codes.TextFileImport, Register.GalderoLicense.HasLicenseOptions.Trial, 0) Then
                Using TextFileImport As New Galdero_Text_File_Import_for_AMAG.TextFileImport
                    TextFileImport.DefaultProfile = "Banner"
                    TextFileImport.ShowDialog()
                End Using
            End If
            ' Reloads local settings and labels first, then asks the service to reload.
            LoadSettings()
            ServiceChannelLoadSettings()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub LoadSettings()
        LoadSettingsShared()
        ShowConfiguredStatus()
    End Sub
    Private Sub SaveSettings()
        SaveSettingsShared()
    End Sub

    ''' <summary>
    ''' Makes up to two attempts, each on a new channel, which is closed after the call or aborted
    ''' when it fails. Each failure is logged in red. After two failures it gives up with no further
    ''' notice.
    ''' </summary>
    Private Sub ServiceChannelLoadSettings()
        For I As Integer = 1 To 2
            Try
                ServiceChannel = ChannelFactory(Of IServiceContract).CreateChannel(IPCBinding, IPCServiceEndpointAddress)
                ServiceChannel.LoadSettings()
                DirectCast(ServiceChannel, ICommunicationObject).Close()
            Catch ex As Exception
                If ServiceChannel IsNot Nothing Then DirectCast(ServiceChannel, ICommunicationObject).Abort()
                Log(ex.Message, True)
                Continue For
            End Try
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Same two-attempt pattern as ServiceChannelLoadSettings.
    ''' </summary>
    Private Sub ServiceChannelSettingsAppStarted()
        For I As Integer = 1 To 2
            Try
                ServiceChannel = ChannelFactory(Of IServiceContract).CreateChannel(IPCBinding, IPCServiceEndpointAddress)
                ServiceChannel.SettingsAppStarted()
                DirectCast(ServiceChannel, ICommunicationObject).Close()
            Catch ex As Exception
                If ServiceChannel IsNot Nothing Then DirectCast(ServiceChannel, ICommunicationObject).Abort()
                Log(ex.Message, True)
                Continue For
            End Try
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Same two-attempt pattern. It only asks the service to run now and does not wait for the
    ''' work.
    ''' </summary>
    Private Sub ServiceChannelWorkNow()
        For I As Integer = 1 To 2
            Try
                ServiceChannel = ChannelFactory(Of IServiceContract).CreateChannel(IPCBinding, IPCServiceEndpointAddress)
                ServiceChannel.WorkNow()
                DirectCast(ServiceChannel, ICommunicationObject).Close()
            Catch ex As Exception
                If ServiceChannel IsNot Nothing Then DirectCast(ServiceChannel, ICommunicationObject).Abort()
                Log(ex.Message, True)
                Continue For
            End Try
            Exit For
        Next
    End Sub


    ''' <summary>
    ''' Runs every 1000 ms, so the buttons and status follow changes made outside this app.
    ''' </summary>
    Private Sub ServiceTimer_Tick(sender As Object, e As EventArgs) Handles ServiceTimer.Tick
        GetServiceStatus()
    End Sub

    Private Sub GetServiceStatus()
        Try
            ' ServiceController keeps the last status it read, so Refresh must come before Status
            ' is read.
            svc.Refresh()
            ServiceStartButton.Enabled = svc.Status = ServiceControllerStatus.Stopped
            ServiceStopButton.Enabled = svc.Status = ServiceControllerStatus.Running
            ' Work Now depends on the named process existing, not on the service status.
            ServiceWorkNowButton.Enabled = Process.GetProcessesByName("Galdero Banner Interface for AMAG").Length <> 0
            ServiceRunningStatusLabel.Text = svc.Status.ToString
            Select Case svc.Status
                Case ServiceControllerStatus.Running
                    ServiceRunningStatusLabel.ForeColor = Color.DarkGreen
                Case ServiceControllerStatus.Stopped
                    ServiceRunningStatusLabel.ForeColor = Color.Red
                Case Else
                    ServiceRunningStatusLabel.ForeColor = SystemColors.ControlText
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ManageLicensesLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles ManageLicensesLink.LinkClicked
        If RegisterShared.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            LoadSettings()
            ServiceChannelLoadSettings()
        End If
    End Sub

    Private Sub SiteLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles SiteLink.LinkClicked
        ' The URL to open is kept in the link's Tag.
        Process.Start(sender.tag)
    End Sub
    Private Sub ServiceStartButton_Click(sender As Object, e As EventArgs) Handles ServiceStartButton.Click
        Try
            svc.Start()
            ' The button is disabled at once. The next timer tick sets it again from the real
            ' status.
            ServiceStartButton.Enabled = False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub ServiceStopButton_Click(sender As Object, e As EventArgs) Handles ServiceStopButton.Click
        Try
            svc.Stop()
            ServiceStopButton.Enabled = False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' Handles FaceImportSettingsButton, which the designer creates hidden along with its status
    ''' label.
    ''' </summary>
    Private Sub FaceImportSettingsButton_Click(sender As Object, e As EventArgs) Handles FaceImportSettingsButton.Click
        Try
            If RegisterShared.GalderoLicense.HasLicense(Register.GalderoLicense.Codes.BannerFaceImport, Register.GalderoLicense.HasLicenseOptions.Trial, 0) Then
                Using BannerFaceImport As New Banner_Face_Import.BannerFaceImport
                    BannerFaceImport.ShowDialog()
                End Using
            End If
            LoadSettings()
            ServiceChannelLoadSettings()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub ErrorEmailerSettings_Click(sender As Object, e As EventArgs) Handles ErrorEmailerSettings.Click
        Try
            If RegisterShared.GalderoLicense.HasLicense(Register.GalderoLicense.Codes.ErrorEmailer, Register.GalderoLicense.HasLicenseOptions.Trial, 0) Then
                Using ErrorEmailer As New Error_Emailer.ErrorEmailer
                    ErrorEmailer.ShowDialog()
                End Using
            End If
            LoadSettings()
            ServiceChannelLoadSettings()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub ServiceWorkNowButton_Click(sender As Object, e As EventArgs) Handles ServiceWorkNowButton.Click
        ServiceChannelWorkNow()
    End Sub

End Class
