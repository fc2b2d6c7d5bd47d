<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRobotClientServer
    Inherits Global.rentetra.frmBaseForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.gbLogin = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.txtConnectionClient = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnEnteghal = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.gbLogin.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbLogin
        '
        Me.gbLogin.CanvasColor = System.Drawing.SystemColors.Control
        Me.gbLogin.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.gbLogin.Controls.Add(Me.LabelX2)
        Me.gbLogin.Controls.Add(Me.LabelX1)
        Me.gbLogin.Controls.Add(Me.txtConnectionClient)
        Me.gbLogin.Controls.Add(Me.btnEnteghal)
        Me.gbLogin.DisabledBackColor = System.Drawing.Color.Empty
        Me.gbLogin.IsShadowEnabled = True
        Me.gbLogin.Location = New System.Drawing.Point(3, 7)
        Me.gbLogin.Margin = New System.Windows.Forms.Padding(5, 8, 5, 8)
        Me.gbLogin.Name = "gbLogin"
        Me.gbLogin.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.gbLogin.Size = New System.Drawing.Size(736, 175)
        '
        '
        '
        Me.gbLogin.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.gbLogin.Style.BackColorGradientAngle = 90
        Me.gbLogin.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.gbLogin.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.gbLogin.Style.BorderBottomWidth = 1
        Me.gbLogin.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.gbLogin.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.gbLogin.Style.BorderLeftWidth = 1
        Me.gbLogin.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.gbLogin.Style.BorderRightWidth = 1
        Me.gbLogin.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.gbLogin.Style.BorderTopWidth = 1
        Me.gbLogin.Style.CornerDiameter = 4
        Me.gbLogin.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.gbLogin.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.gbLogin.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.gbLogin.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        '
        '
        '
        Me.gbLogin.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.gbLogin.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.gbLogin.TabIndex = 2
        Me.gbLogin.Tag = "0"
        '
        'txtConnectionClient
        '
        '
        '
        '
        Me.txtConnectionClient.Border.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.txtConnectionClient.Border.BorderBottomWidth = 1
        Me.txtConnectionClient.Border.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBackground
        Me.txtConnectionClient.Border.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.txtConnectionClient.Border.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.txtConnectionClient.Border.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.txtConnectionClient.Border.Class = "TextBoxBorder"
        Me.txtConnectionClient.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtConnectionClient.DisabledBackColor = System.Drawing.Color.Black
        Me.txtConnectionClient.FocusHighlightEnabled = True
        Me.txtConnectionClient.Location = New System.Drawing.Point(8, 18)
        Me.txtConnectionClient.Margin = New System.Windows.Forms.Padding(5, 8, 5, 8)
        Me.txtConnectionClient.MaxLength = 0
        Me.txtConnectionClient.Name = "txtConnectionClient"
        Me.txtConnectionClient.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtConnectionClient.PreventEnterBeep = True
        Me.txtConnectionClient.Size = New System.Drawing.Size(714, 27)
        Me.txtConnectionClient.TabIndex = 3
        Me.txtConnectionClient.Text = "Data Source=server.example\SQLEXPRESS ;Initial Catalog=forooshgah ;Persist Securit" &
    "y Info=True;User ID=appuser ;Password=<password>"
        Me.txtConnectionClient.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtConnectionClient.WatermarkText = "اتصال به کلاینت"
        '
        'btnEnteghal
        '
        Me.btnEnteghal.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnEnteghal.ColorTable = DevComponents.DotNetBar.eButtonColor.MagentaWithBackground
        Me.btnEnteghal.FocusCuesEnabled = False
        Me.btnEnteghal.Location = New System.Drawing.Point(247, 78)
        Me.btnEnteghal.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnEnteghal.Name = "btnEnteghal"
        Me.btnEnteghal.Size = New System.Drawing.Size(218, 42)
        Me.btnEnteghal.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnEnteghal.TabIndex = 2
        Me.btnEnteghal.Text = "انتقال"
        '
        'LabelX1
        '
        Me.LabelX1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX1.AutoSize = True
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.ForeColor = System.Drawing.Color.Red
        Me.LabelX1.Location = New System.Drawing.Point(570, 56)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(152, 22)
        Me.LabelX1.TabIndex = 263
        Me.LabelX1.Text = "این فرم در مرحله تست میباشد"
        Me.LabelX1.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'LabelX2
        '
        Me.LabelX2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX2.AutoSize = True
        Me.LabelX2.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.ForeColor = System.Drawing.Color.Red
        Me.LabelX2.Location = New System.Drawing.Point(22, 144)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(684, 22)
        Me.LabelX2.TabIndex = 264
        Me.LabelX2.Text = "این ماژول براساس کد عمل میکند . به همین دلیل باید کد کالا و کد اشخاص و کد صندوق " &
    "و کد بانک در نرم افزار فرستنده و گیرنده یکسان باشد"
        Me.LabelX2.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'frmRobotClientServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.ClientSize = New System.Drawing.Size(742, 184)
        Me.Controls.Add(Me.gbLogin)
        Me.Font = New System.Drawing.Font("B Yekan", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Name = "frmRobotClientServer"
        Me.Text = "ربات ارتباط با کلاینت آفلاین"
        Me.gbLogin.ResumeLayout(False)
        Me.gbLogin.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gbLogin As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents btnEnteghal As DevComponents.DotNetBar.ButtonX
    Public WithEvents txtConnectionClient As DevComponents.DotNetBar.Controls.TextBoxX
    Private WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Private WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
End Class
