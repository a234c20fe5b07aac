Namespace maintenance
    ' The listener's six DICOM settings, edited in a modal dialog.
    Public Class ucMaintDICOM
        Inherits UserControl

        ''' <summary>
        ''' The label order matches mstrValues in New and the indexes SaveSettings reads: 2 is Port,
        ''' 5 is Remote C-STORE Port.
        ''' </summary>
        Private Shared ReadOnly mstrLabels() As String = {"AE Title", "IP Address", "Port", "Remote AE Title", "Remote C-STORE IP", "Remote C-STORE Port"}
        ''' <summary>
        ''' Six boxes, indexes 0 to 5, since VB array bounds are inclusive.
        ''' </summary>
        Private ReadOnly mtxtValues(5) As TextBox

        Public Sub New(ByVal pblnAllowEdit As Boolean)
            ' Settings are read once, when the control is built, so the dialog shows the values as
            ' they were then.
            Dim mstrValues() As String = {Settings.AETitle, Settings.IPAddress, CStr(Settings.Port), Settings.RemoteAETitle, Settings.RemoteIPCSTORE, CStr(Settings.RemotePortCSTORE)}
            Size = New Size(300, 164)
            For mlngIndex As Integer = 0 To 5
                ' The name drops spaces and hyphens: "Port" gives txtPort and "Remote C-STORE IP"
                ' gives txtRemoteCSTOREIP. Rows are 26 pixels apart, so row 5 sits at y 138;
                ' labels sit 3 pixels lower to line up with the box text.
                mtxtValues(mlngIndex) = New TextBox With {.Name = "txt" & mstrLabels(mlngIndex).Replace(" ", "").Replace("-", ""), .Text = mstrValues(mlngIndex), .Location = New Point(140, 8 + mlngIndex * 26), .Width = 150, .ReadOnly = Not pblnAllowEdit}
                Controls.Add(New Label With {.Text = mstrLabels(mlngIndex), .Location = New Point(8, 11 + mlngIndex * 26), .AutoSize = True})
                Controls.Add(mtxtValues(mlngIndex))
            Next
        End Sub

        ' Save writes the settings; Cancel leaves them.
        Public Function ShowDialogOnMdiChild(ByVal pblnSizable As Boolean, ByVal pblnShowButtons As Boolean, ByVal pblnShowInTaskbar As Boolean, ByVal pblnMaximized As Boolean, ByVal poParent As Form, ByVal pblnTopMost As Boolean) As DialogResult
            ' The dialog is 36 pixels taller than the control, leaving a strip for the buttons at
            ' Height + 4.
            Using ofrmDialog As New Form With {.Text = "DICOM Settings", .ClientSize = New Size(Width, Height + 36), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MaximizeBox = False, .MinimizeBox = False}
                Dim obtnSave As New Button With {.Name = "btnSave", .Text = "Save", .Location = New Point(Width - 170, Height + 4)}
                Dim obtnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(Width - 85, Height + 4)}
                ' Save has no DialogResult of its own, so refused input keeps the dialog open;
                ' setting the form's DialogResult closes it only after a successful save.
                AddHandler obtnSave.Click, Sub()
                                               If SaveSettings() Then ofrmDialog.DialogResult = DialogResult.OK
                                           End Sub
                ' Me becomes a child of the dialog, so disposing the dialog at End Using also
                ' disposes this control.
                ofrmDialog.Controls.AddRange({Me, obtnSave, obtnCancel})
                ofrmDialog.CancelButton = obtnCancel
                Return ofrmDialog.ShowDialog(poParent)
            End Using
        End Function

        ' A port that is not a number is refused.
        Private Function SaveSettings() As Boolean
            Dim mlngPort, mlngRemotePort As Integer
            ' OrElse stops at the first bad port; for example "104x" in Port shows the message,
            ' saves nothing and leaves the dialog open.
            If Not Integer.TryParse(mtxtValues(2).Text, mlngPort) OrElse Not Integer.TryParse(mtxtValues(5).Text, mlngRemotePort) Then
                MessageBox.Show("A port must be a number.", MyGlobals.Msg, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            Settings.Save(mtxtValues(0).Text, mtxtValues(1).Text, mlngPort, mtxtValues(3).Text, mtxtValues(4).Text, mlngRemotePort)
            ' Raised only after Save, so handlers see the new values.
            MyGlobals.GlobalEvents.RaiseONCODICOMSettingsChanged(Me, EventArgs.Empty)
            Return True
        End Function
    End Class
End Namespace
