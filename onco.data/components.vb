' The suite's controls: the designer properties as plain properties.
Namespace components
    ''' <summary>
    ''' Nesting the enums here lets designer code name them as clsUserControlStyle.eButtonSize and
    ''' clsUserControlStyle.eImageType, the types of ucGraphicButton's ButtonSize and ButtonType.
    ''' </summary>
    Public Class clsUserControlStyle
        Public Enum eButtonSize
            ControlBoxSize
            GraphicSmall
        End Enum

        Public Enum eImageType
            AdapterFlat
            CopyFlat
            DWCONNECTOR
            Folder_openFlat
            Paper_EraserFlat
            StopFlat
        End Enum
    End Class

    Public Class clsSecurity
        Public Enum eSecurityPoint
            None
        End Enum
    End Class

    Namespace Validation
        ''' <summary>
        ''' An enum declared in a Module is reached as modValidator.eInputType; ucTextBox.InputTypes
        ''' holds an array of it.
        ''' </summary>
        Public Module modValidator
            Public Enum eInputType
                None
            End Enum
        End Module
    End Namespace

    Public Class ucToolStripMenuItem
        Inherits ToolStripMenuItem

        Public Property Value As Object

        ''' <summary>
        ''' Adding the item to the container means the container's Dispose disposes it too, as
        ''' designer-built forms do with their components.
        ''' </summary>
        Public Sub New(ByVal pContainer As System.ComponentModel.IContainer)
            pContainer.Add(Me)
        End Sub
    End Class

    Public Class ucButton
        Inherits Button
    End Class

    ''' <summary>
    ''' Each property only stores its value; no member here overrides painting or layout, so the
    ''' inherited Button draws as usual.
    ''' </summary>
    Public Class ucGraphicButton
        Inherits ucButton

        Public Property ButtonSize As clsUserControlStyle.eButtonSize
        Public Property ButtonType As clsUserControlStyle.eImageType
        Public Property GradientHigh As Color
        Public Property GradientLow As Color
        Public Property GradientMiddle As Color
        Public Property GradientLowCenterPoint As Single
        Public Property GradientLowCenterPointOffset As Single
        Public Property ImageMargin As Padding
        Public Property ImageSize As Size
        Public Property SideImage As Image
        Public Property SideImageFont As Font
        Public Property SideImageSize As Size
        Public Property TextMargin As Padding
        Public Property TextShaddowOffset As Point
        Public Property ValueMember As Object
    End Class

    Public Class ucTextBox
        Inherits TextBox

        Public Property ForeColorCurrent As Color
        Public Property InputTypes As Validation.modValidator.eInputType()
        Public Property SecurityPoint As clsSecurity.eSecurityPoint
        Public Property TrimOnLeave As Boolean

        ''' <summary>
        ''' Same container registration as ucToolStripMenuItem, so the text box is disposed with the
        ''' container.
        ''' </summary>
        Public Sub New(ByVal pContainer As System.ComponentModel.IContainer)
            pContainer.Add(Me)
        End Sub
    End Class
End Namespace
