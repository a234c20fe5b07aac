' ExecuteLogin is a stand-in for the suite's sign-in service, which is not rebuilt here: the current user
' is signed in.
Public Module modLaunchApp
    ' Reads the user's values of the settings file.
    Public Sub InitAppUserIniValues()
        MyGlobals.DevelopmentMode = ReadIniValueBln("settings", "DevelopmentMode", False, "")
    End Sub

    Public Function ExecuteLogin(ByVal pblnShowLogin As Boolean, ByVal pblnForceLogin As Boolean) As Boolean
        Return True
    End Function
End Module
