' Runs a DICOM listener from an MDI form that mostly stays hidden behind a tray icon. When the
' window handle is created, PreLaunch checks INI paths and instance conflicts and builds the
' shared globals. Load then logs in, creates any missing tables, opens an appending log file,
' starts the listener and subscribes to the settings and flush events. The listener's debug lines
' go to that log, which is copied to a numbered .bak and emptied once it passes 10 MB. A user
' close only hides the form, while other close reasons stop the listener and release the writer.
Option Explicit On
Option Strict On

Imports System.IO
Imports onco.data
Imports onco.data.clsDataAccess
Imports onco.data.clsDataAccess.enumDatabaseRef
Imports onco.data.clsDataAccess.SQLExecutionType
Imports onco.data.clsGlobals
Imports onco.data.clsSharedMethod
Imports onco.data.clsErrorLog
Imports onco.data.components
Imports onco.business.DICOM.DICOMManager
Imports onco.business.DICOM.modDICOM
Imports onco.presentation
Imports onco.presentation.maintenance

Partial Public Class MDIMain
    Inherits MDIMainBase

    ''' <summary>
    ''' Limit in bytes: 10 * 1024 * 1024 = 10,485,760. Rotation needs the file to be larger than
    ''' this, so a file of exactly this size is kept.
    ''' </summary>
    Private Const LOG_FILE_SIZE As Integer = 10 * 1024 * 1024 '10MB
    ''' <summary>
    ''' WithEvents routes WriteDebugLog to moListener_WriteDebugLog. StartListener and
    ''' RestartListener replace it, and a non-user close sets it to Nothing.
    ''' </summary>
    Private WithEvents moListener As clsDICOMListener
    ''' <summary>
    ''' Holds at most one log viewer. FormClosed clears it so the next menu click builds a new one.
    ''' </summary>
    Private WithEvents mfrmDICOM As frmDICOM
    ''' <summary>
    ''' Open in append mode from Load until a non-user close. CheckLogFileSize replaces it during
    ''' rotation.
    ''' </summary>
    Private moLogWriter As StreamWriter
    ''' <summary>
    ''' Refreshed before each size check, because FileInfo caches the length it last read.
    ''' </summary>
    Private moLogFileInfo As FileInfo
    Private WithEvents mNotifyDropDownMenu As ContextMenuStrip

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        InitializeMenuStrip(MenuStrip)
        Me.notify.Icon = Me.Icon
        Me.ToolsStripVisibility = False
    End Sub

    ''' <summary>
    ''' Creates each table only when DoesTblExist reports it missing, so later starts leave existing
    ''' tables and data untouched.
    ''' </summary>
    Private Sub CheckTables()
        Try
            If DoesTblExist(DBMain, "tblTX_Accuray") = False Then
                SQLExecCmd(DBMain, "CREATE TABLE tblTX_Accuray (lngTXID int IDENTITY(1,1), lngPatientID int, lngStageID int, dteTreatment datetime, lngFX int, dblPlannedDose real, dblDeliveredDose real, dblDoseCGY real, lngSOPID int)", ExecuteNonQuery, -1, True, False)
            End If

            If DoesTblExist(DBMain, "tblDICOM_SOP") = False Then
                ' Raw DICOM bytes are stored in varbinary(MAX), and lngParentSOPID points to
                ' another row of this same table.
                SQLExecCmd(DBMain, "CREATE TABLE tblDICOM_SOP (lngSOPID int IDENTITY(1,1), lngPatientID int, lngStageID int, strSOPClassUID varchar(64), strSOPInstanceUID varchar(64), strStudyInstanceUID varchar(64), strSeriesInstanceUID varchar(64), strStationName varchar(16), bytDICOM varbinary(MAX), strDescription varchar(MAX), bytReport varbinary(MAX), blnActive bit, lngParentSOPID int, strPatientName varchar(255), blnDICOMCompressed bit)", ExecuteNonQuery, -1, True, False)
            End If

            If DoesTblExist(DBMain, "tblDICOM_UPS") = False Then
                ' Each work item links to two SOP rows, an RT plan and a beam treatment record,
                ' through its two lngSOPID columns.
                SQLExecCmd(DBMain, "CREATE TABLE tblDICOM_UPS (lngUPSID int IDENTITY(1,1), lngPatientID int, lngStageID int, lngUPSState int, strTransactionUID varchar(64), dblProgress real, strWorkItemCode varchar(10), lngScheduleID int, lngSOPID_RTPlan int, lngSOPID_RTBeamTX int)", ExecuteNonQuery, -1, True, False)
            End If
        Catch ex As Exception
            ' The error is shown and logged, and End stops the program before the listener starts;
            ' a close here would only hide the form.
            WriteErrorLog(ex, True, 0, "", "")
            End
        End Try
    End Sub

    ''' <summary>
    ''' Called before every debug line is written. The writer is closed first so the file can be
    ''' copied, then the log is copied to the first free backup name and truncated, and a new
    ''' appending writer is opened.
    ''' </summary>
    Private Sub CheckLogFileSize()
        moLogFileInfo.Refresh()

        If moLogFileInfo.Length > LOG_FILE_SIZE Then
            moLogWriter.Flush()
            moLogWriter.Dispose()

            ' The search starts from the live log name, which exists, so the loop runs at least
            ' once. With oncodicom_log1.bak and oncodicom_log2.bak present, it tries 1 and 2 and
            ' settles on 3.
            Dim mstrFilename As String = moLogFileInfo.FullName
            Dim mlngVersion As Integer

            'check if backup log file already exists
            'if so determine what next available name will be using a looping counter
            While (File.Exists(mstrFilename))

                mlngVersion = mlngVersion + 1
                mstrFilename = IO.Path.Combine(MyGlobals.Path.Environment, "oncodicom_log" & CStr(mlngVersion) & ".bak")
            End While

            ' The exception from a failed copy or truncation still reaches
            ' moListener_WriteDebugLog, which swallows it, so that debug line is lost.
            Try
                'copy file to backup filename
                File.Copy(moLogFileInfo.FullName, mstrFilename)

                'clear contents of log file
                Using mWriter As New StreamWriter(moLogFileInfo.FullName, False)
                    ' Opening with append set to False already empties the file.
                    mWriter.Write("")
                End Using
            Finally
                'reopen stream, also after a failed copy or clear
                moLogWriter = New StreamWriter(moLogFileInfo.FullName, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the local AE title, IP and port, plus the remote AE title and C-STORE address, from
    ''' Settings. Storing the result in the WithEvents field connects its events to this form.
    ''' </summary>
    Private Sub StartListener()
        Dim mDICOMInterface As New clsDICOMInterface
        mDICOMInterface.AETitle = Settings.AETitle
        mDICOMInterface.IP = Settings.IPAddress
        mDICOMInterface.Port = Settings.Port
        mDICOMInterface.RemoteAETitle = Settings.RemoteAETitle
        mDICOMInterface.RemoteIP = Settings.RemoteIPCSTORE
        mDICOMInterface.RemoteAEPort = Settings.RemotePortCSTORE

        Me.moListener = onco.business.DICOM.DICOMManager.StartListener(mDICOMInterface)
    End Sub

    Private Sub RestartListener()
        'restart if AETitle or Port have changed, or start if the listener is missing after a failed load
        If moListener Is Nothing OrElse moListener.DICOMInterface.AETitle <> Settings.AETitle OrElse moListener.DICOMInterface.Port <> Settings.Port Then
            ' Changes to the IP or remote settings alone do not lead here. The old listener is
            ' stopped before the new one starts on the configured port.
            If moListener IsNot Nothing Then Me.moListener.StopListening()
            Me.moListener = Nothing

            StartListener()

            ' Keeps an open log viewer attached to the new listener rather than the stopped one.
            If mfrmDICOM IsNot Nothing Then mfrmDICOM.Listener = moListener
        End If
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)

        ' Runs before Load, so MyGlobals exists when MDIMain_Load logs in and starts the listener.
        PreLaunch()
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        Dim mblnStartMax As Boolean = ReadIniValueBln("oncodicom", "StartMax", DebugMode(), "")

        ' Unless StartMax reads true, the form ends up hidden and only the tray icon remains.
        If mblnStartMax = False Then
            ' Posted, since the show that raises Load would undo a Hide made during it.
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.Hide))
        End If

        frmSplash.WaitOnSplash()
        ' The base OnLoad raises Load, so MDIMain_Load runs only after the splash wait.
        MyBase.OnLoad(e)
    End Sub

    Private Sub MDIMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The log writer is opened before StartListener, so the first WriteDebugLog already has a
        ' writer. An exception here is logged and the remaining steps are skipped. A listener
        ' missing for that reason is started later by RestartListener or mnuViewLog_Click.
        Try
            Call LaunchApplication()

            FinalizeLoad()

            Call CheckTables()

            Dim mstrFilename As String = IO.Path.Combine(MyGlobals.Path.Environment, "oncodicom_log.txt")
            moLogFileInfo = New FileInfo(mstrFilename)
            moLogWriter = New StreamWriter(mstrFilename, True)

            StartListener()

            ' Subscribed last, so a failure earlier in Load leaves both events unhandled.
            AddHandler MyGlobals.GlobalEvents.ONCODICOMSettingsChanged, AddressOf GlobalEvents_ONCODICOMSettingsChanged
            AddHandler MyGlobals.GlobalEvents.ONCODICOMFlushLog, AddressOf GlobalEvents_ONCODICOMFlushLog
        Catch mException As Exception
            WriteErrorLog(mException, True, 0, "", "")
        End Try
    End Sub

    Private Sub MDIMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' A close from the user cancels and hides the form to the tray. Only other reasons, such
        ' as a Windows shutdown, stop the listener and flush the log.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True

            Me.Visible = False
        Else
            If moListener IsNot Nothing Then
                moListener.StopListening()
                moListener = Nothing
            End If

            If moLogWriter IsNot Nothing Then
                moLogWriter.Flush()
                moLogWriter.Dispose()
                moLogWriter = Nothing
            End If
        End If

    End Sub

    Private Sub mnuViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewLog.Click
        If mfrmDICOM Is Nothing Then
            ' The form needs a listener, also when it failed to start during load.
            If moListener Is Nothing Then StartListener()
            mfrmDICOM = New frmDICOM(moListener)
            ' MyGlobals.Parent was set to MDIMain in PreLaunch, so the viewer opens inside this
            ' form.
            mfrmDICOM.MdiParent = MyGlobals.Parent
        End If

        mfrmDICOM.Show()
    End Sub

    Private Sub mfrmDICOM_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles mfrmDICOM.FormClosed
        ' Disposing and clearing the field makes the next View Log click create a fresh viewer.
        mfrmDICOM.Dispose()
        mfrmDICOM = Nothing
    End Sub

    Private Sub moListener_WriteDebugLog(ByVal pstrDebug As String) Handles moListener.WriteDebugLog
        Try
            CheckLogFileSize()

            ' Lines are stamped as month/day/year with 24-hour time and milliseconds, then two
            ' spaces and the text. They stay buffered until a flush event, rotation or a non-user
            ' close.
            moLogWriter.WriteLine(Now.ToString("MM/dd/yyyy HH:mm:ss.fff") & "  " & pstrDebug)
        Catch ex As Exception
            ' A missing writer or a failed rotation drops the line. Execution breaks into the
            ' debugger only in debug mode.
            If DebugMode() = True Then Stop
        End Try
    End Sub

    Private Sub mnuSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSettings.Click
        Using mucMaintDICOM As New ucMaintDICOM(True)
            mucMaintDICOM.ShowDialogOnMdiChild(False, True, False, False, MyGlobals.Parent, False)
        End Using


        ' Compares the running listener's AE title and port with Settings as they stand after the
        ' modal dialog closes.
        RestartListener()
    End Sub

    Private Sub GlobalEvents_ONCODICOMSettingsChanged(ByVal sender As Object, ByVal e As EventArgs)
        Settings.Refresh()
    End Sub

    Private Sub GlobalEvents_ONCODICOMFlushLog(ByVal sender As Object, ByVal e As EventArgs)
        ' Lets other parts of the program push buffered lines to disk without closing the writer.
        If moLogWriter IsNot Nothing Then moLogWriter.Flush()
    End Sub

    Private Sub mnuDevUtility_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DevUtility

    End Sub

    Private Sub mnuAccessPoint_Click(ByVal pAccessPoint As eAccessPoints) Handles MyBase.AccessPoint
        ' Acts only in development mode with the developer menu visible, and only the Debugger
        ' case then does anything.
        If MyGlobals.DevelopmentMode = False Then Exit Sub
        If Me.mnuDeveloperUtilities_Base.Visible = False Then Exit Sub

        Select Case pAccessPoint
            Case eAccessPoints.Debugger
                If DebugMode() = True Then Stop
            Case eAccessPoints.ForceReinstall
            Case eAccessPoints.ForceUpdate
            Case eAccessPoints.ReportServices
            Case eAccessPoints.Utility
        End Select

    End Sub

#Region " System Tray "

    Private Sub notify_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles notify.DoubleClick
        ' Each double click flips visibility, and showing the form also maximizes it.
        Me.Visible = Not (Me.Visible)
        If Me.Visible Then
            Me.WindowState = FormWindowState.Maximized
        End If

    End Sub

    Private Sub notify_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles notify.MouseClick
        ' An open tray menu is closed first, which returns its items to the main menu before a
        ' right click borrows them again.
        HideNotifyContextStrip()

        Select Case e.Button
            Case MouseButtons.Right
                ShowNotifyMenu()
        End Select
    End Sub

    Private Sub notify_ContextMenu_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs)
        ' Removed at once, so the handler runs once per menu shown and never accumulates.
        RemoveHandler notify.ContextMenuStrip.Closed, AddressOf notify_ContextMenu_Closed

        For icount As Integer = 0 To notify.ContextMenuStrip.Items.Count - 1
            ' Setting the owner takes the item out of its current strip (Mono's Items.Add does not),
            ' so index 0 is always the next item and the original order is kept.
            notify.ContextMenuStrip.Items(0).Owner = Me.MainMenuStrip
        Next
    End Sub

    Private Sub HideNotifyContextStrip()
        If notify.ContextMenuStrip Is Nothing = False Then notify.ContextMenuStrip.Close()
    End Sub

    Private Sub ShowNotifyMenu()
        ' The tray menu has no items of its own. It borrows the main menu's items each time it
        ' opens, and notify_ContextMenu_Closed gives them back.
        If notify.ContextMenuStrip Is Nothing = True Then notify.ContextMenuStrip = New ContextMenuStrip

        If Me.MainMenuStrip Is Nothing = True Then
            ' Ensures the borrowed items have a strip to return to when the tray menu closes.
            Me.MainMenuStrip = MenuStrip
        End If

        For iCount As Integer = 0 To Me.MainMenuStrip.Items.Count - 1
            ' Items move from the main menu into the tray menu. The loop bound is read once at the
            ' start, and setting each owner removes the item from the main strip.
            Me.MainMenuStrip.Items(0).Owner = notify.ContextMenuStrip
        Next

        ' Added on each show and removed in the Closed handler.
        AddHandler notify.ContextMenuStrip.Closed, AddressOf notify_ContextMenu_Closed

        notify.ContextMenuStrip.Show(Cursor.Position)
    End Sub

#End Region

End Class

Module ONCODICOM
    Public MyGlobals As clsGlobals

    ''' <summary>
    ''' The process ends if INI paths fail to load, another instance is counted, or another instance
    ''' shares this directory or database. The globals are built only after all four checks pass.
    ''' </summary>
    Public Sub PreLaunch()
        If LoadINIPaths() = False Then End
        If InstanceCount() > 1 Then End
        If SameDirectoryInstanceConflict() = True Then End
        If SameDBInstanceConflict() = True Then End

        MyGlobals = New clsGlobals(clsGlobals.eProgram.ONCODICOM)
        MyGlobals.Parent = MDIMain
        MyGlobals.MDI_Client = MDIMain.MDIClient
        ' Both libraries receive the same globals object, so all of them share one state.
        onco.data.DllDeclarations.MyGlobals = MyGlobals
        onco.presentation.DllDeclarations.MyGlobals = MyGlobals
        MDIMain.oGlobalEvents = clsGlobalEvents.GetGlobalEvents()
        modLaunchApp.InitAppUserIniValues()
    End Sub

    Public Sub LaunchApplication()
        ' A failed login ends the program. The patch update check starts only after a successful
        ' login.
        If modLaunchApp.ExecuteLogin(True, False) = False Then End
        clsUpdate.StartCheckForUpdates(clsUpdate.eUpdateType.Patch)
    End Sub
End Module
