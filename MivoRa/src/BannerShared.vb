Imports System.IO

''' <summary>
''' Provides services that the Settings App will need
''' </summary>
Module BannerShared

    ' where to store settings and certificates
    ' also used per user
    Public SettingsPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                                 "Galdero Tech\Banner Interface")

    ''' <summary>
    ''' Settings.xml sits in the machine-wide CommonApplicationData folder, so all users share
    ''' one file.
    ''' </summary>
    Public Settings As New SettingsDic("Settings.xml", SettingsPath, False)

    Public LogMaintainer As New LogMaintainerClass

    Public RegisterShared As New Register.Register


    Public Sub LoadSettingsShared()
        Settings.Read()
        RegisterShared.LoadSettings()
    End Sub

    ''' <summary>
    ''' Only Settings.xml is written here; registration data is not saved by this call.
    ''' </summary>
    Public Sub SaveSettingsShared()
        Settings.Save()
    End Sub

End Module
