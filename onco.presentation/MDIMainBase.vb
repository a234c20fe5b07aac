' The suite's main window: an MDI container with a tool strip and a developer menu.
Public Class MDIMainBase
    Inherits Form

    ''' <summary>
    ''' Each member becomes one developer-menu item in the enum's value order, so index 2 of the
    ''' menu is ForceUpdate; adding or moving a member shifts the items after it.
    ''' </summary>
    Public Enum eAccessPoints
        Debugger
        ForceReinstall
        ForceUpdate
        ReportServices
        Utility
    End Enum

    Public Event AccessPoint(ByVal pAccessPoint As eAccessPoints)
    Public Event DevUtility(ByVal sender As Object, ByVal e As EventArgs)

    Public oGlobalEvents As clsGlobalEvents
    Protected WithEvents mnuDeveloperUtilities_Base As New ToolStripMenuItem("&Developer Utilities")
    Protected WithEvents btnUpdate As New ucButton With {.Text = "Update", .AutoSize = True}
    Private ReadOnly mtsTools As New ToolStrip

    ''' <summary>
    ''' A ToolStrip takes only ToolStripItems, so the update button goes in through a
    ''' ToolStripControlHost.
    ''' </summary>
    Public Sub New()
        IsMdiContainer = True
        mtsTools.Items.Add(New ToolStripControlHost(btnUpdate))
        Controls.Add(mtsTools)
    End Sub

    Public ReadOnly Property MDIClient As MdiClient
        Get
            ' Setting IsMdiContainer adds an MdiClient to Controls; the property finds it there,
            ' and gives Nothing if there is none.
            Return Controls.OfType(Of MdiClient).FirstOrDefault
        End Get
    End Property

    Public WriteOnly Property ToolsStripVisibility As Boolean
        Set(ByVal value As Boolean)
            mtsTools.Visible = value
        End Set
    End Property

    ' Adds the developer menu: an item for each access point, and Dev Utility.
    Public Sub InitializeMenuStrip(ByVal poMenuStrip As MenuStrip)
        For Each meAccessPoint As eAccessPoints In [Enum].GetValues(GetType(eAccessPoints))
            ' VB's For Each declares the loop variable afresh for each pass, so each lambda raises
            ' its own access point.
            mnuDeveloperUtilities_Base.DropDownItems.Add(meAccessPoint.ToString, Nothing, Sub() RaiseEvent AccessPoint(meAccessPoint))
        Next
        mnuDeveloperUtilities_Base.DropDownItems.Add("Dev Utility", Nothing, Sub(sender, e) RaiseEvent DevUtility(sender, e))
        ' The menu goes at the end of poMenuStrip's items.
        poMenuStrip.Items.Add(mnuDeveloperUtilities_Base)
    End Sub

    ' The developer menu shows only in development mode.
    Public Sub FinalizeLoad()
        ' Visible reads DevelopmentMode at this call only; a later change to it does not show or
        ' hide the menu.
        mnuDeveloperUtilities_Base.Visible = MyGlobals.DevelopmentMode
    End Sub
End Class

Public Module DllDeclarations
    ''' <summary>
    ''' Module members are reached without qualification, so other code uses MyGlobals directly.
    ''' </summary>
    Public MyGlobals As clsGlobals
End Module

Public Class frmSplash
    Inherits Form

    ' Shows the splash for a moment while the main window loads.
    Public Shared Sub WaitOnSplash()
        Using ofrmSplash As New frmSplash With {.FormBorderStyle = FormBorderStyle.FixedSingle, .ControlBox = False, .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(300, 100), .ShowInTaskbar = False}
            ofrmSplash.Controls.Add(New Label With {.Text = MyGlobals.Msg & " is starting...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
            ' Show is modeless and Refresh paints the label at once, because the thread then
            ' sleeps and handles no paint messages; the splash closes when Using disposes it.
            ofrmSplash.Show()
            ofrmSplash.Refresh()
            Threading.Thread.Sleep(500)
        End Using
    End Sub
End Class
