' The jobs of the started program, through MDIMain and frmDICOM.
Public Class ProgramTests
    ''' <summary>
    ''' Main creates tblTX_Accuray with a strKept column before the start; the program must add the
    ''' other two tables and leave that one as it is.
    ''' </summary>
    <Fact>
    Public Sub StartCreatesMissingTablesKeepsExistingOneAndAnswersEcho()
        Main()
        ' SQLite's count(*) comes back as a Long, hence 3L.
        Assert.Equal(3L, Query("SELECT count(*) FROM sqlite_master WHERE name IN ('tblTX_Accuray', 'tblDICOM_SOP', 'tblDICOM_UPS')"))
        Assert.Contains("strKept", CStr(Query("SELECT sql FROM sqlite_master WHERE name = 'tblTX_Accuray'")))
        Assert.True(Echo(Settings.Port))
    End Sub

    <Fact>
    Public Sub LogRollsOverPast10MBAndReachesTheFileOnFlushLog()
        Assert.True(Echo(Main().Invoke(Function() Settings.Port)))
        ' Main wrote an 11 MB log before the start; past 10 MB it must have been moved aside as
        ' oncodicom_log1.bak.
        Assert.True(New FileInfo(Path.Combine(Environment, "oncodicom_log1.bak")).Length > 10 * 1024 * 1024)
        clsGlobalEvents.GetGlobalEvents.RaiseONCODICOMFlushLog(Nothing, EventArgs.Empty)
        ' FileShare.ReadWrite lets the open succeed even while the program holds the log open for
        ' writing.
        Using oReader As New StreamReader(New FileStream(Path.Combine(Environment, "oncodicom_log.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Dim mstrLog As String = oReader.ReadToEnd
            Assert.Contains("C-ECHO-RQ received", mstrLog)
            ' The new log holds only what came after the rollover, so it stays well under 1 MB.
            Assert.True(mstrLog.Length < 1024 * 1024)
        End Using
    End Sub

    <Fact>
    Public Sub ViewLogShowsLinesAndStartStopSCPStopsAndStartsTheListener()
        Main()
        ' OnUI runs each step on the program's UI thread, where its controls must be touched.
        OnUI(Sub() Main.mnuViewLog.PerformClick())
        Dim ofrmDICOM As frmDICOM = Application.OpenForms.OfType(Of frmDICOM).Single
        Dim mstrCaptions As String = ""

        ' The first click stops the listener, so Echo fails; the second click starts it again.
        OnUI(Sub() ofrmDICOM.ubtnStartSCP.PerformClick())
        Assert.False(Echo(Settings.Port))
        OnUI(Sub() mstrCaptions = ofrmDICOM.ubtnStartSCP.Text)
        OnUI(Sub() ofrmDICOM.ubtnStartSCP.PerformClick())
        Assert.True(Echo(Settings.Port))
        OnUI(Sub() mstrCaptions &= ofrmDICOM.ubtnStartSCP.Text & ofrmDICOM.utxtDebug.Text)
        OnUI(Sub() ofrmDICOM.Close())

        ' The captions read after stop, then after start, then the debug text; "StartStop" means
        ' the button reads Start while stopped and Stop while running.
        Assert.StartsWith("StartStop", mstrCaptions)
        Assert.Contains("C-ECHO-RQ received", mstrCaptions)
    End Sub

    <Fact>
    Public Sub TrayMenuTakesTheMainMenuItemsAndGivesThemBack()
        Dim mlngCounts As New List(Of Integer)
        OnUI(Sub()
                 mlngCounts.Add(Main.MenuStrip.Items.Count)
                 ' The private tray click handler is called by reflection with a right click,
                 ' standing in for a click on the tray icon.
                 GetType(MDIMain).GetMethod("notify_MouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Main, {Main.notify, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)})
                 mlngCounts.AddRange({Main.notify.ContextMenuStrip.Items.Count, Main.MenuStrip.Items.Count})
                 Main.notify.ContextMenuStrip.Close()
             End Sub)
        OnUI(Sub() mlngCounts.Add(Main.MenuStrip.Items.Count))
        ' Expected: the main menu's count, the tray menu holding as many, the main menu empty
        ' meanwhile, and all items back once the tray menu closed, read in a second OnUI after the
        ' close is handled.
        Assert.Equal({mlngCounts(0), mlngCounts(0), 0, mlngCounts(0)}, mlngCounts)
    End Sub

    <Fact>
    Public Sub DeveloperMenuShowsInDevelopmentModeAndRaisesTheAccessPoints()
        Dim mlstPoints As New List(Of Object)
        AddHandler Main().AccessPoint, Sub(peAccessPoint) mlstPoints.Add(peAccessPoint)
        OnUI(Sub()
                 ' The developer menu is added last; Available, unlike Visible, does not depend on
                 ' the strip being on screen, so it shows what FinalizeLoad set under
                 ' DevelopmentMode=True.
                 Dim oMenu As ToolStripMenuItem = Main.MenuStrip.Items.OfType(Of ToolStripMenuItem).Last
                 mlstPoints.Add(oMenu.Available)
                 ' Item 2 is ForceUpdate, the third member of eAccessPoints.
                 oMenu.DropDownItems(2).PerformClick()
             End Sub)
        Assert.Equal({True, MDIMain.eAccessPoints.ForceUpdate}, mlstPoints)
    End Sub

    <Fact>
    Public Sub SavedSettingsMoveTheListenerToTheNewPort()
        Dim mlngPort As Integer = Main().Invoke(Function() Settings.Port)
        ' BeginInvoke, because the settings dialog is modal and the click does not return until it
        ' closes; the loop then polls for the dialog by its title.
        Dim oClick As IAsyncResult = Main.BeginInvoke(Sub() Main.mnuSettings.PerformClick())
        Dim ofrmDialog As Form = Nothing
        Do Until ofrmDialog IsNot Nothing
            Threading.Thread.Sleep(100)
            ofrmDialog = Application.OpenForms.OfType(Of Form).FirstOrDefault(Function(poForm) poForm.Text = "DICOM Settings")
        Loop

        OnUI(Sub()
                 ' txtPort and btnSave are the names ucMaintDICOM gives its port box and Save
                 ' button.
                 ofrmDialog.Controls.Find("txtPort", True)(0).Text = CStr(mlngPort + 1)
                 CType(ofrmDialog.Controls.Find("btnSave", True)(0), Button).PerformClick()
             End Sub)
        ' EndInvoke waits for the click, and so for the save and its handlers, to finish before
        ' the ports are checked.
        Main.EndInvoke(oClick)
        Assert.True(Echo(mlngPort + 1))
        ' The old port must no longer answer.
        Assert.False(Echo(mlngPort))
    End Sub
End Class
