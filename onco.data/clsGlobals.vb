' The program's globals, which the libraries share through DllDeclarations.MyGlobals.
Public Class clsGlobals
    Public Enum eProgram
        ONCODICOM = 1
    End Enum

    Public Class clsPath
        ' The folder of the log files and the error log.
        Public Property Environment As String
    End Class

    ' LoadINIPaths fills this before any clsGlobals exists.
    Friend Shared ReadOnly moPath As New clsPath

    Public Property Parent As Form
    Public Property MDI_Client As MdiClient
    Public Property DevelopmentMode As Boolean
    Public ReadOnly Property Path As clsPath = moPath
    Public ReadOnly Property GlobalEvents As clsGlobalEvents = clsGlobalEvents.GetGlobalEvents()

    ' The title of the message boxes.
    Public ReadOnly Property Msg As String

    Public Sub New(ByVal peProgram As eProgram)
        Msg = peProgram.ToString
    End Sub
End Class

' The events that the suite's code raises for the whole process.
Public Class clsGlobalEvents
    Private Shared ReadOnly moGlobalEvents As New clsGlobalEvents

    Public Event ONCODICOMSettingsChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ONCODICOMFlushLog(ByVal sender As Object, ByVal e As EventArgs)

    Private Sub New()
    End Sub

    Public Shared Function GetGlobalEvents() As clsGlobalEvents
        Return moGlobalEvents
    End Function

    Public Sub RaiseONCODICOMSettingsChanged(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ONCODICOMSettingsChanged(sender, e)
    End Sub

    Public Sub RaiseONCODICOMFlushLog(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ONCODICOMFlushLog(sender, e)
    End Sub
End Class

Public Module DllDeclarations
    Public MyGlobals As clsGlobals
End Module

Public Class DisplayValueClass(Of TDisplay, TValue)
    Public Property Display As TDisplay
    Public Property Value As TValue

    Public Sub New(ByVal pDisplay As TDisplay, ByVal pValue As TValue)
        Display = pDisplay
        Value = pValue
    End Sub
End Class
