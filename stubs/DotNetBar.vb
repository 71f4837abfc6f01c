' Stand-in for the DevComponents DotNetBar controls that frmGDbroker's designer uses: WinForms'
' own Panel, Button and Label, with only the members the designer sets.
Namespace DevComponents.DotNetBar

    Public Enum eDotNetBarStyle
        StyleManagerControlled
    End Enum

    Public Enum eColorSchemePart
        PanelBackground
        PanelBorder
        PanelText
    End Enum

    Public Enum eButtonColor
        OrangeWithBackground
    End Enum

    Public Enum eCornerType
        Square
    End Enum

    Public Class RoundRectangleShapeDescriptor
    End Class

    Public Class StyleColor
        Public Property Color As Color
        Public Property ColorSchemePart As eColorSchemePart
    End Class

    Public Class ItemStyle
        Public Property Alignment As StringAlignment
        Public ReadOnly Property BackColor1 As New StyleColor
        Public ReadOnly Property BackColor2 As New StyleColor
        Public ReadOnly Property BorderColor As New StyleColor
        Public ReadOnly Property ForeColor As New StyleColor
        Public Property GradientAngle As Integer
    End Class

    Public Class ElementStyle
        Public Property CornerType As eCornerType
    End Class

    ''' <summary>
    ''' Colours and style set on this panel are only stored and never drawn, unlike DotNetBar's
    ''' PanelEx, which paints its background, border and text from them.
    ''' </summary>
    Public Class PanelEx
        Inherits Panel
        Public Property CanvasColor As Color
        Public Property ColorSchemeStyle As eDotNetBarStyle
        Public Property DisabledBackColor As Color
        Public ReadOnly Property Style As New ItemStyle
    End Class

    Public Class ButtonX
        Inherits Button
        Public Property ColorTable As eButtonColor
        Public Property Shape As RoundRectangleShapeDescriptor
        Public Property Style As eDotNetBarStyle

        Public Property TextColor As Color
            Get
                Return ForeColor
            End Get
            Set(value As Color)
                ForeColor = value
            End Set
        End Property
    End Class

    Public Class LabelX
        Inherits Label
        Public ReadOnly Property BackgroundStyle As New ElementStyle
    End Class

End Namespace
