' Part of the stand-ins for the maker's libraries: where they keep their settings.
Friend Module StandInSettings

    ''' <summary>
    ''' A settings file in the settings program's folder.
    ''' </summary>
    Friend Function Open(FileName As String) As SettingsDic
        Return New SettingsDic(FileName, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                                      "Galdero Tech\Banner Interface"), False)
    End Function

End Module
