<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDICOM
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDICOM))
        Me.ubtnStartSCP = New onco.data.components.ucGraphicButton()
        Me.utxtDebug = New onco.data.components.ucTextBox(Me.components)
        Me.ubtnClear = New onco.data.components.ucGraphicButton()
        Me.ubtnCopy = New onco.data.components.ucGraphicButton()
        Me.ubtnOpen = New onco.data.components.ucGraphicButton()
        Me.ubtnEcho = New onco.data.components.ucGraphicButton()
        Me.SuspendLayout()
        '
        'ubtnStartSCP
        '
        Me.ubtnStartSCP.BackgroundImage = Nothing
        Me.ubtnStartSCP.ButtonSize = onco.data.components.clsUserControlStyle.eButtonSize.GraphicSmall
        Me.ubtnStartSCP.ButtonType = onco.data.components.clsUserControlStyle.eImageType.DWCONNECTOR
        Me.ubtnStartSCP.GradientLowCenterPoint = 0.5!
        Me.ubtnStartSCP.GradientLowCenterPointOffset = 0.5!
        Me.ubtnStartSCP.Image = CType(resources.GetObject("ubtnStartSCP.Image"), System.Drawing.Image)
        Me.ubtnStartSCP.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ubtnStartSCP.ImageMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnStartSCP.ImageSize = New System.Drawing.Size(16, 24)
        Me.ubtnStartSCP.Location = New System.Drawing.Point(15, 12)
        Me.ubtnStartSCP.Name = "ubtnStartSCP"
        Me.ubtnStartSCP.SideImage = Nothing
        Me.ubtnStartSCP.SideImageFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.ubtnStartSCP.SideImageSize = New System.Drawing.Size(24, 24)
        Me.ubtnStartSCP.Size = New System.Drawing.Size(85, 25)
        Me.ubtnStartSCP.TabIndex = 3
        Me.ubtnStartSCP.Text = "Start SCP"
        Me.ubtnStartSCP.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ubtnStartSCP.TextMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnStartSCP.TextShaddowOffset = New System.Drawing.Point(1, 1)
        Me.ubtnStartSCP.UseVisualStyleBackColor = True
        Me.ubtnStartSCP.ValueMember = Nothing
        '
        'utxtDebug
        '
        Me.utxtDebug.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.utxtDebug.BackColor = System.Drawing.SystemColors.Window
        Me.utxtDebug.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.utxtDebug.ForeColorCurrent = System.Drawing.SystemColors.WindowText
        Me.utxtDebug.InputTypes = New onco.data.components.Validation.modValidator.eInputType(0) {}
        Me.utxtDebug.Location = New System.Drawing.Point(15, 43)
        Me.utxtDebug.Multiline = True
        Me.utxtDebug.Name = "utxtDebug"
        Me.utxtDebug.ReadOnly = True
        Me.utxtDebug.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.utxtDebug.SecurityPoint = onco.data.components.clsSecurity.eSecurityPoint.None
        Me.utxtDebug.Size = New System.Drawing.Size(757, 306)
        Me.utxtDebug.TabIndex = 2
        Me.utxtDebug.TrimOnLeave = False
        '
        'ubtnClear
        '
        Me.ubtnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ubtnClear.BackgroundImage = Nothing
        Me.ubtnClear.ButtonSize = onco.data.components.clsUserControlStyle.eButtonSize.ControlBoxSize
        Me.ubtnClear.ButtonType = onco.data.components.clsUserControlStyle.eImageType.Paper_EraserFlat
        Me.ubtnClear.GradientHigh = System.Drawing.SystemColors.Control
        Me.ubtnClear.GradientLow = System.Drawing.SystemColors.Control
        Me.ubtnClear.GradientLowCenterPoint = 0.5!
        Me.ubtnClear.GradientLowCenterPointOffset = 0.5!
        Me.ubtnClear.GradientMiddle = System.Drawing.SystemColors.Control
        Me.ubtnClear.Image = CType(resources.GetObject("ubtnClear.Image"), System.Drawing.Image)
        Me.ubtnClear.ImageMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnClear.ImageSize = New System.Drawing.Size(16, 24)
        Me.ubtnClear.Location = New System.Drawing.Point(747, 17)
        Me.ubtnClear.Name = "ubtnClear"
        Me.ubtnClear.SideImage = Nothing
        Me.ubtnClear.SideImageFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.ubtnClear.SideImageSize = New System.Drawing.Size(24, 24)
        Me.ubtnClear.Size = New System.Drawing.Size(25, 20)
        Me.ubtnClear.TabIndex = 4
        Me.ubtnClear.TabStop = False
        Me.ubtnClear.Text = ""
        Me.ubtnClear.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ubtnClear.TextMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnClear.TextShaddowOffset = New System.Drawing.Point(1, 1)
        Me.ubtnClear.UseVisualStyleBackColor = True
        Me.ubtnClear.ValueMember = Nothing
        '
        'ubtnCopy
        '
        Me.ubtnCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ubtnCopy.BackgroundImage = Nothing
        Me.ubtnCopy.ButtonSize = onco.data.components.clsUserControlStyle.eButtonSize.ControlBoxSize
        Me.ubtnCopy.ButtonType = onco.data.components.clsUserControlStyle.eImageType.CopyFlat
        Me.ubtnCopy.GradientHigh = System.Drawing.SystemColors.Control
        Me.ubtnCopy.GradientLow = System.Drawing.SystemColors.Control
        Me.ubtnCopy.GradientLowCenterPoint = 0.5!
        Me.ubtnCopy.GradientLowCenterPointOffset = 0.5!
        Me.ubtnCopy.GradientMiddle = System.Drawing.SystemColors.Control
        Me.ubtnCopy.Image = CType(resources.GetObject("ubtnCopy.Image"), System.Drawing.Image)
        Me.ubtnCopy.ImageMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnCopy.ImageSize = New System.Drawing.Size(16, 24)
        Me.ubtnCopy.Location = New System.Drawing.Point(716, 17)
        Me.ubtnCopy.Name = "ubtnCopy"
        Me.ubtnCopy.SideImage = Nothing
        Me.ubtnCopy.SideImageFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.ubtnCopy.SideImageSize = New System.Drawing.Size(24, 24)
        Me.ubtnCopy.Size = New System.Drawing.Size(25, 20)
        Me.ubtnCopy.TabIndex = 3
        Me.ubtnCopy.TabStop = False
        Me.ubtnCopy.Text = ""
        Me.ubtnCopy.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ubtnCopy.TextMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnCopy.TextShaddowOffset = New System.Drawing.Point(1, 1)
        Me.ubtnCopy.UseVisualStyleBackColor = True
        Me.ubtnCopy.ValueMember = Nothing
        '
        'ubtnOpen
        '
        Me.ubtnOpen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ubtnOpen.BackgroundImage = Nothing
        Me.ubtnOpen.ButtonSize = onco.data.components.clsUserControlStyle.eButtonSize.ControlBoxSize
        Me.ubtnOpen.ButtonType = onco.data.components.clsUserControlStyle.eImageType.Folder_openFlat
        Me.ubtnOpen.GradientHigh = System.Drawing.SystemColors.Control
        Me.ubtnOpen.GradientLow = System.Drawing.SystemColors.Control
        Me.ubtnOpen.GradientLowCenterPoint = 0.5!
        Me.ubtnOpen.GradientLowCenterPointOffset = 0.5!
        Me.ubtnOpen.GradientMiddle = System.Drawing.SystemColors.Control
        Me.ubtnOpen.Image = CType(resources.GetObject("ubtnOpen.Image"), System.Drawing.Image)
        Me.ubtnOpen.ImageMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnOpen.ImageSize = New System.Drawing.Size(16, 16)
        Me.ubtnOpen.Location = New System.Drawing.Point(685, 17)
        Me.ubtnOpen.Name = "ubtnOpen"
        Me.ubtnOpen.SideImage = Nothing
        Me.ubtnOpen.SideImageFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.ubtnOpen.SideImageSize = New System.Drawing.Size(24, 24)
        Me.ubtnOpen.Size = New System.Drawing.Size(25, 20)
        Me.ubtnOpen.TabIndex = 5
        Me.ubtnOpen.TabStop = False
        Me.ubtnOpen.Text = ""
        Me.ubtnOpen.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ubtnOpen.TextMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnOpen.TextShaddowOffset = New System.Drawing.Point(1, 1)
        Me.ubtnOpen.UseVisualStyleBackColor = True
        Me.ubtnOpen.ValueMember = Nothing
        '
        'ubtnEcho
        '
        Me.ubtnEcho.BackgroundImage = Nothing
        Me.ubtnEcho.ButtonSize = onco.data.components.clsUserControlStyle.eButtonSize.GraphicSmall
        Me.ubtnEcho.ButtonType = onco.data.components.clsUserControlStyle.eImageType.AdapterFlat
        Me.ubtnEcho.GradientLowCenterPoint = 0.5!
        Me.ubtnEcho.GradientLowCenterPointOffset = 0.5!
        Me.ubtnEcho.Image = CType(resources.GetObject("ubtnEcho.Image"), System.Drawing.Image)
        Me.ubtnEcho.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ubtnEcho.ImageMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnEcho.ImageSize = New System.Drawing.Size(16, 24)
        Me.ubtnEcho.Location = New System.Drawing.Point(106, 12)
        Me.ubtnEcho.Name = "ubtnEcho"
        Me.ubtnEcho.SideImage = Nothing
        Me.ubtnEcho.SideImageFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.ubtnEcho.SideImageSize = New System.Drawing.Size(24, 24)
        Me.ubtnEcho.Size = New System.Drawing.Size(85, 25)
        Me.ubtnEcho.TabIndex = 6
        Me.ubtnEcho.Text = "Test Echo"
        Me.ubtnEcho.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ubtnEcho.TextMargin = New System.Windows.Forms.Padding(0)
        Me.ubtnEcho.TextShaddowOffset = New System.Drawing.Point(1, 1)
        Me.ubtnEcho.UseVisualStyleBackColor = True
        Me.ubtnEcho.ValueMember = Nothing
        '
        'frmDICOM
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 361)
        Me.Controls.Add(Me.ubtnEcho)
        Me.Controls.Add(Me.ubtnOpen)
        Me.Controls.Add(Me.ubtnCopy)
        Me.Controls.Add(Me.ubtnClear)
        Me.Controls.Add(Me.utxtDebug)
        Me.Controls.Add(Me.ubtnStartSCP)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(639, 344)
        Me.Name = "frmDICOM"
        Me.Text = "DICOM"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ubtnStartSCP As onco.data.components.ucGraphicButton
    Friend WithEvents utxtDebug As onco.data.components.ucTextBox
    Friend WithEvents ubtnClear As onco.data.components.ucGraphicButton
    Friend WithEvents ubtnCopy As onco.data.components.ucGraphicButton
    Friend WithEvents ubtnOpen As onco.data.components.ucGraphicButton
    Friend WithEvents ubtnEcho As onco.data.components.ucGraphicButton
End Class
