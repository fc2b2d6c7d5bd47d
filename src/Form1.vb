' Builds the main window's navigation pane at load time with two buttons, each of which opens a
' fresh form instance when clicked. CreateNewPanel adds a ButtonItem to the given pane and picks
' its Click handler by the pane name.
Imports DevComponents.DotNetBar

Public Class Form1
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        CreateNewPanel(NavigationPane1, "فاکتور فروش", "cal", Nothing)
        CreateNewPanel(NavigationPane1, "دریافت", "note", Nothing)
    End Sub
    Private Sub OpenFactorForoosh()
        Dim frm As New frmFactorForoosh
        frm.Show()

    End Sub
    Private Sub OpenDaryaft()
        Dim frm As New frmDaryaft
        frm.Show()

    End Sub
    Private Function CreateNewPanel(ByVal navPane As NavigationPane, paneTitle As String, paneName As String, image As Image) As ButtonItem

        Dim bi As New ButtonItem()

        bi.ButtonStyle = eButtonStyle.ImageAndText
        bi.Image = image
        bi.Name = paneName
        bi.OptionGroup = "navBar"
        bi.Text = paneTitle
        ' Only "cal" and "note" get a handler; any other name gives a button that does nothing
        ' when clicked.
        If (paneName = "cal") Then
            AddHandler bi.Click, AddressOf OpenFactorForoosh
        ElseIf (paneName = "note") Then
            AddHandler bi.Click, AddressOf OpenDaryaft
        End If

        navPane.Items.Add(bi)
        ' Recalculated after each add so that the new button is laid out.
        navPane.RecalcLayout()

        Return bi
    End Function
    Private Sub DataGridView1_CellContentClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

    End Sub

    ''' <summary>
    ''' Shows a message box each time the grid's Text property changes.
    ''' </summary>
    Private Sub DataGridView1_TextChanged(sender As System.Object, e As System.EventArgs) Handles DataGridView1.TextChanged
        MsgBox("textchange")
    End Sub
End Class
