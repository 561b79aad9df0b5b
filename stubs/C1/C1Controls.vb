' Stand-in for the ComponentOne WinForms controls (C1.Win.C1Input, C1.Win.C1SuperTooltip), which are
' not served here. Plain WinForms controls that carry the members the project's designers set.
Namespace C1.Win.C1Input

    Public Enum VisualStyle
        Custom
        System
        Office
        Office2010Blue
        VS2010
        Control
    End Enum

    Public Enum VerticalAlignEnum
        Top
        Middle
        Bottom
    End Enum

    Public Class C1Button
        Inherits Button
        Implements ComponentModel.ISupportInitialize

        Public Property VisualStyle As VisualStyle
        Public Property VisualStyleBaseStyle As VisualStyle

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1TextBox
        Inherits TextBox
        Implements ComponentModel.ISupportInitialize

        Public Property VisualStyle As VisualStyle
        Public Property VisualStyleBaseStyle As VisualStyle
        Public Property VerticalAlign As VerticalAlignEnum
        Public Property BorderColor As Color
        Public Property TextDetached As Boolean

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace C1.Win.C1SuperTooltip

    Public Class C1SuperLabel
        Inherits Label
    End Class

    Public Class C1SuperTooltip
        Inherits ToolTip

        Public Sub New(container As ComponentModel.IContainer)
            MyBase.New(container)
        End Sub

        Public Property Font As Font
        Public Property RightToLeft As RightToLeft
    End Class

End Namespace
