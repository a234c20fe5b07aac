Namespace ucMessageBox
    ''' <summary>
    ''' Question is 1, so the default value 0 names no member and DisplayBoundCombo shows no icon
    ''' for it.
    ''' </summary>
    Public Enum msgIconType
        Question = 1
    End Enum

    Public Module modMessageBox
        ' A modal prompt over poOwner, or MyGlobals.Parent, with a combo bound to poDataSource. OK gives the chosen
        ' value; Cancel gives poCancelValue.
        Public Function DisplayBoundCombo(ByVal pstrMessage As String, ByVal pstrTitle As String, ByVal poDataSource As Object, ByVal pstrValueMember As String, ByVal pstrDisplayMember As String, ByVal peIcon As msgIconType, ByVal poSelectedValue As Object, ByVal poCancelValue As Object, ByVal pblnDropDownList As Boolean, ByVal pblnShowInTaskbar As Boolean, ByVal pblnTopMost As Boolean, ByVal peDrawMode As DrawMode, ByVal poFont As Font, ByVal poOwner As IWin32Window) As Object
            ' Using disposes the form and its controls only after the return value has been read
            ' from the combo.
            Using ofrmPrompt As New Form With {.Text = pstrTitle, .ClientSize = New Size(380, 110), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MaximizeBox = False, .MinimizeBox = False}
                Dim ocboChoice As New ComboBox With {.Name = "cboChoice", .Location = New Point(52, 46), .Width = 316, .DropDownStyle = If(pblnDropDownList, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)}
                Dim obtnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(212, 78)}
                Dim obtnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(293, 78)}

                ofrmPrompt.Controls.AddRange({New PictureBox With {.Image = If(peIcon = msgIconType.Question, SystemIcons.Question.ToBitmap, Nothing), .Location = New Point(12, 12), .Size = New Size(32, 32)}, New Label With {.Text = pstrMessage, .Location = New Point(52, 12), .Size = New Size(316, 30)}, ocboChoice, obtnOK, obtnCancel})
                ofrmPrompt.AcceptButton = obtnOK
                ofrmPrompt.CancelButton = obtnCancel

                ' DisplayMember and ValueMember are set before DataSource so the items bind with
                ' them once; SelectedValue then picks the item whose ValueMember equals
                ' poSelectedValue.
                ocboChoice.DisplayMember = pstrDisplayMember
                ocboChoice.ValueMember = pstrValueMember
                ocboChoice.DataSource = poDataSource
                ocboChoice.SelectedValue = poSelectedValue
                ' When poSelectedValue matches no item the first item is chosen, so OK can return
                ' a value; with an empty source the index stays -1.
                If ocboChoice.SelectedIndex < 0 AndAlso ocboChoice.Items.Count > 0 Then ocboChoice.SelectedIndex = 0

                ' OK with no selected value, as with an empty data source, also returns
                ' poCancelValue.
                If ofrmPrompt.ShowDialog(If(poOwner, MyGlobals.Parent)) = DialogResult.OK AndAlso ocboChoice.SelectedValue IsNot Nothing Then Return ocboChoice.SelectedValue
                Return poCancelValue
            End Using
        End Function
    End Module
End Namespace
