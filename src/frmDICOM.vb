' Provides a window for watching and controlling a DICOM listener that is handed in through the
' constructor: it starts and stops the listener, shows its debug log, reads DICOM files from disk,
' and runs a C-ECHO test. Log events from the listener may arrive on other threads, so they pass
' through AppendDebug, which moves them onto the UI thread. The start/stop button's image type
' also records the current state: UpdateStartButton sets it, and the click handler reads it back
' to choose between stopping and starting. Load reads IsListening, so a listener must already be
' assigned by then.
Imports onco.business.DICOM
Imports onco.data
Imports onco.data.components

Public Class frmDICOM
#Region " Enumerations "

    Private Enum eButtonType
        Start
        [Stop]
    End Enum

#End Region
#Region " Member Variables "

    Private WithEvents moListener As DICOMManager.clsDICOMListener

#End Region
#Region " Properties "

    ''' <summary>
    ''' Replacing the listener stops the old one first, then sets the button to match whether the
    ''' new one is already listening; assigning the same instance changes nothing.
    ''' </summary>
    Public Property Listener As DICOMManager.clsDICOMListener
        Get
            Return moListener
        End Get
        Set(ByVal value As DICOMManager.clsDICOMListener)
            If Not moListener.Equals(value) Then
                moListener.StopListening()
                moListener = value
                If moListener.IsListening Then
                    UpdateStartButton(eButtonType.Stop)
                Else
                    UpdateStartButton(eButtonType.Start)
                End If
            End If
        End Set
    End Property

#End Region
#Region " Constructor "

    Public Sub New(ByVal poListener As DICOMManager.clsDICOMListener)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        moListener = poListener
    End Sub

#End Region
#Region " Functions "
    ''' <summary>
    ''' When the caller is not on the text box's thread, the method queues itself through
    ''' BeginInvoke and returns without waiting for the append to finish.
    ''' </summary>
    Private Sub AppendDebug(ByVal pstrMessage As String)
        With utxtDebug
            If .InvokeRequired Then
                .BeginInvoke(New clsSharedMethod.DelegateInvoker(Of String)(AddressOf AppendDebug), pstrMessage)
            Else
                .AppendText(pstrMessage)

            End If
        End With
    End Sub

    ''' <summary>
    ''' The text comes from the enum name ("Start" or "Stop"), and the image type is the value that
    ''' ubtnStartSCP_Click tests.
    ''' </summary>
    Private Sub UpdateStartButton(ByVal peType As eButtonType)
        ubtnStartSCP.Text = peType.ToString
        Select Case peType
            Case eButtonType.Start
                ubtnStartSCP.ButtonType = clsUserControlStyle.eImageType.DWCONNECTOR
            Case eButtonType.Stop
                ubtnStartSCP.ButtonType = clsUserControlStyle.eImageType.StopFlat
        End Select
    End Sub

#End Region
#Region " Events "

    ''' <summary>
    ''' Because the field is declared WithEvents, setting it to Nothing detaches the WriteDebugLog
    ''' handler; the listener itself is not stopped here.
    ''' </summary>
    Private Sub frmDICOM_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        moListener = Nothing
    End Sub

    Private Sub frmDICOM_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim peType As eButtonType

        If moListener.IsListening Then
            peType = eButtonType.Stop
        Else
            peType = eButtonType.Start
        End If

        UpdateStartButton(peType)
    End Sub

    ''' <summary>
    ''' The action depends on the button's image rather than on IsListening, so the button has to
    ''' stay in step through UpdateStartButton.
    ''' </summary>
    Private Sub ubtnStartSCP_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ubtnStartSCP.Click
        With ubtnStartSCP
            If .ButtonType = clsUserControlStyle.eImageType.StopFlat Then
                moListener.StopListening()
                UpdateStartButton(eButtonType.Start)
            Else
                moListener.StartListener()
                UpdateStartButton(eButtonType.Stop)
            End If
        End With
    End Sub

    Private Sub moListener_WriteDebugLog(ByVal pstrDebug As String) Handles moListener.WriteDebugLog
        AppendDebug(pstrDebug & vbCrLf)
    End Sub

    Private Sub ubtnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ubtnClear.Click
        utxtDebug.Clear()
    End Sub

    Private Sub ubtnCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ubtnCopy.Click
        My.Computer.Clipboard.SetText(utxtDebug.Text)
    End Sub

    Private Sub ubtnOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ubtnOpen.Click
        Try
            Using dlg As New OpenFileDialog
                If dlg.ShowDialog = DialogResult.OK Then
                    ' Nothing here is the enum's zero value; it stays at zero for files that have
                    ' a header.
                    Dim penTS As modDICOM.eTransferSyntaxUID = Nothing

                    ' For a file without a header, the user chooses from every transfer syntax
                    ' value, with names reformatted for display, for example IMPLICIT_VR_LE
                    ' becoming "IMPLICIT VR LE".
                    If Not clsDICOMMessage.HasHeader(dlg.FileName) Then
                        Dim plstTS As New List(Of onco.data.DisplayValueClass(Of String, modDICOM.eTransferSyntaxUID))
                        For Each peTS As modDICOM.eTransferSyntaxUID In [Enum].GetValues(GetType(modDICOM.eTransferSyntaxUID))
                            plstTS.Add(New onco.data.DisplayValueClass(Of String, modDICOM.eTransferSyntaxUID)(peTS.ToString.Replace("Endian", "-Endian").Replace("_", " "), peTS))
                        Next
                        penTS = CType(ucMessageBox.modMessageBox.DisplayBoundCombo("DICOM header was not found. What transfer syntax should be used when reading this file?", MyGlobals.Msg, plstTS, "Value", "Display", ucMessageBox.msgIconType.Question, penTS, penTS, True, False, True, DrawMode.Normal, Nothing, Nothing), modDICOM.eTransferSyntaxUID)

                        ' If the returned value is still the enum's zero value, the file is not
                        ' read.
                        If (penTS = Nothing) Then Exit Sub
                    End If


                    Dim poMsg As clsDICOMMessage = clsDICOMMessage.ReadMessage(dlg.FileName, penTS)
                    utxtDebug.AppendText(poMsg.GetMessageDetails)
                End If
            End Using
        Catch ex As Exception
            utxtDebug.AppendText("========= ERROR =========")
            utxtDebug.AppendText(ex.ToString)
            utxtDebug.AppendText("========= ERROR =========")
        End Try
    End Sub

    Private Sub ubtnEcho_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ubtnEcho.Click
        With moListener.DICOMInterface
            ' The listener's own address and AE title are used as both calling and called side.
            Dim pblnResult As Boolean = DICOMManager.clsDICOMListener.clsDICOMSession.TryECHO(.IP, .Port, .AETitle, .AETitle, {modDICOM.eTransferSyntaxUID.IMPLICIT_VR_LE}, {DICOMManager.VERIFICATION_UID})
            ' The association offers only implicit VR little endian and the verification UID, and
            ' only pass or fail is reported.
            MessageBox.Show("C-ECHO test result: " & If(pblnResult, "SUCCESS", "FAIL"), MyGlobals.Msg, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End With
    End Sub

#End Region

End Class
