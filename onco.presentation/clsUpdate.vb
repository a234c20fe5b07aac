' Stand-in: the suite's update server is not rebuilt here. The check finds no update.
Public Class clsUpdate
    Public Enum eUpdateType
        Patch
    End Enum

    Public Shared Sub StartCheckForUpdates(ByVal peUpdateType As eUpdateType)
    End Sub
End Class
