Imports System.ServiceModel

''' <summary>
''' Describes things we will do in IPC contract
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True)>
Public Class IPCSettings
    Implements IPCShared.ISettingsContract

    ''' <summary>
    ''' With InstanceContextMode.Single, one IPCSettings object serves every incoming call. With
    ''' no settings window open, the line is dropped.
    ''' </summary>
    Public Function Log(What As String, Alarm As Boolean) Implements IPCShared.ISettingsContract.Log
        BannerSettings()?.Log(What, Alarm)
    End Function

    ''' <summary>
    ''' Finds the window by its Name among open forms and returns Nothing when none is open.
    ''' </summary>
    Public Function BannerSettings() As BannerSettings
        For Each f As Form In Application.OpenForms
            If f.Name = "BannerSettings" Then
                Return f
            End If
        Next
    End Function


End Class
