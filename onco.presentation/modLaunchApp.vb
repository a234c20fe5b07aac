' Stand-in: the suite's sign-in service is not rebuilt here. ExecuteLogin signs in the current user of the
' machine. InitAppUserIniValues is the real reading of the user's settings.
Public Module modLaunchApp
    ''' <summary>Reads the user's values of the settings file into MyGlobals.</summary>
    Public Sub InitAppUserIniValues()
        MyGlobals.DevelopmentMode = ReadIniValueBln("settings", "DevelopmentMode", False, "")
    End Sub

    ''' <summary>Signs the current user in; False ends the program.</summary>
    Public Function ExecuteLogin(ByVal pblnShowLogin As Boolean, ByVal pblnForceLogin As Boolean) As Boolean
        Return True
    End Function
End Module
