' Stand-in for the DevComponents DotNetBar control library, which rentetra's windows use and which
' no package registry serves: only the members the project calls, as plain Windows Forms controls.

Public Enum eButtonStyle
    [Default]
    ImageAndText
End Enum

Public Enum eDotNetBarStyle
    Office2007
    StyleManagerControlled
End Enum

Public Enum eColorSchemePart
    None
    ItemBackground
    PanelBackground
    PanelBackground2
    PanelBorder
    PanelText
End Enum

Public Enum eStyleBorderType
    None
    Solid
End Enum

Public Enum eCornerType
    Square
    Rounded
End Enum

Public Enum eStyleTextAlignment
    Near
    Center
    Far
End Enum

Public Enum eButtonColor
    [Default]
    MagentaWithBackground
End Enum

''' <summary>The look of a panel, label or text box border, as the designer files set it.</summary>
Public Class ElementStyle
    Public Property [Class] As String
    Public Property BackColorSchemePart As eColorSchemePart
    Public Property BackColor2SchemePart As eColorSchemePart
    Public Property BackColorGradientAngle As Integer
    Public Property BorderColorSchemePart As eColorSchemePart
    Public Property BorderBottom As eStyleBorderType
    Public Property BorderLeft As eStyleBorderType
    Public Property BorderRight As eStyleBorderType
    Public Property BorderTop As eStyleBorderType
    Public Property BorderBottomWidth As Integer
    Public Property BorderLeftWidth As Integer
    Public Property BorderRightWidth As Integer
    Public Property BorderTopWidth As Integer
    Public Property CornerDiameter As Integer
    Public Property CornerType As eCornerType
    Public Property TextAlignment As eStyleTextAlignment
    Public Property TextLineAlignment As eStyleTextAlignment
    Public Property TextColorSchemePart As eColorSchemePart
End Class

Public Class Office2007Form
    Inherits Form
    Public Property EnableGlass As Boolean
End Class

Public Class LabelX
    Inherits Label
    Public ReadOnly Property BackgroundStyle As New ElementStyle

    Private _textAlignment As StringAlignment

    Public Property TextAlignment As StringAlignment
        Get
            Return _textAlignment
        End Get
        Set(value As StringAlignment)
            _textAlignment = value
            TextAlign = {ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight}(value)
        End Set
    End Property
End Class

Public Class ButtonX
    Inherits Button
    Public Property ColorTable As eButtonColor
    Public Property FocusCuesEnabled As Boolean
    Public Property Style As eDotNetBarStyle
End Class

''' <summary>An item of a NavigationPane; the pane's button for it raises Click.</summary>
Public Class ButtonItem
    Public Property ButtonStyle As eButtonStyle
    Public Property Image As Image
    Public Property Name As String
    Public Property OptionGroup As String
    Public Property Text As String
    Public Event Click As EventHandler

    Friend Sub RaiseClick()
        RaiseEvent Click(Me, EventArgs.Empty)
    End Sub
End Class

''' <summary>A panel that shows one button per item after RecalcLayout.</summary>
Public Class NavigationPane
    Inherits Panel
    Public ReadOnly Property Items As New List(Of ButtonItem)

    Public Sub RecalcLayout()
        Controls.Clear()
        For Each item In Items
            Dim current = item
            Dim btn As New Button With {.Name = item.Name, .Text = item.Text, .Image = item.Image,
                .TextImageRelation = TextImageRelation.ImageBeforeText, .Dock = DockStyle.Top, .Height = 32}
            AddHandler btn.Click, Sub() current.RaiseClick()
            Controls.Add(btn)
            btn.BringToFront()
        Next
    End Sub
End Class

Namespace Controls

    Public Class GroupPanel
        Inherits Panel
        Public Property CanvasColor As Color
        Public Property ColorSchemeStyle As eDotNetBarStyle
        Public Property DisabledBackColor As Color
        Public Property IsShadowEnabled As Boolean
        Public ReadOnly Property Style As New ElementStyle
        Public ReadOnly Property StyleMouseDown As New ElementStyle
        Public ReadOnly Property StyleMouseOver As New ElementStyle
    End Class

    Public Class TextBoxX
        Inherits TextBox
        Public ReadOnly Property Border As New ElementStyle
        Public Property DisabledBackColor As Color
        Public Property FocusHighlightEnabled As Boolean
        Public Property PreventEnterBeep As Boolean
        Public Property WatermarkText As String
    End Class

    Public Class DataGridViewX
        Inherits DataGridView
        Private raisingValueChanged As Boolean

        ''' <summary>
        ''' One committed edit raises CellValueChanged once: Mono's grid commits the open edit again
        ''' when a handler of this event sets DataSource, which would raise it without end.
        ''' </summary>
        Protected Overrides Sub OnCellValueChanged(e As DataGridViewCellEventArgs)
            If raisingValueChanged Then Return
            raisingValueChanged = True
            Try
                MyBase.OnCellValueChanged(e)
            Finally
                raisingValueChanged = False
            End Try
        End Sub

        ''' <summary>
        ''' Enter commits the edit. Mono's grid would then also move down to a row that a
        ''' CellValueChanged handler may have just bound away, and fail.
        ''' </summary>
        Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
            If keyData = Keys.Enter AndAlso IsCurrentCellInEditMode Then Return EndEdit()
            Return MyBase.ProcessDialogKey(keyData)
        End Function
    End Class

    ''' <summary>A button column whose Click is raised when one of its cells is clicked.</summary>
    Public Class DataGridViewButtonXColumn
        Inherits DataGridViewButtonColumn
        Public Property EnableMarkup As Boolean
        Public Property Image As Image
        Public Event Click As EventHandler

        Protected Overrides Sub OnDataGridViewChanged()
            MyBase.OnDataGridViewChanged()
            If DataGridView IsNot Nothing Then AddHandler DataGridView.CellClick, AddressOf CellClicked
        End Sub

        Private Sub CellClicked(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex >= 0 AndAlso DataGridView.Columns(e.ColumnIndex) Is Me Then RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
