''' <summary>
''' The user's settings, kept by Visual Basic's GetSetting and SaveSetting, and the start's options.
''' </summary>
Public Module MyGlobal

    Public Enum ENUM_SETTINGS
        CustomFolders
    End Enum

    ''' <summary>
    ''' Set by the start's /skipsystem; Scanner then reports the major version as 999.
    ''' </summary>
    Public gSkipSystem As Boolean

    Public Function GetSetting(ByVal setting As ENUM_SETTINGS, ByVal sDefault As String) As String
        Return Interaction.GetSetting("Wellavio UDC", "Settings", setting.ToString, sDefault)
    End Function

    Public Sub SaveSetting(ByVal setting As ENUM_SETTINGS, ByVal sValue As String)
        Interaction.SaveSetting("Wellavio UDC", "Settings", setting.ToString, sValue)
    End Sub
End Module
