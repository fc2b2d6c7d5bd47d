Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.ComponentModel
Imports FMessegeBox
Public Class frmBaseForm
    Inherits Office2007Form



#Region "public properties"

    ''' <summary>
    ''' This design-time metadata makes the value editable in the Properties window under Design.
    ''' </summary>
    <Category("Design")> _
   <Description("")> _
   <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
   <Browsable(True)> _
   <EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property LastChangedDate As String

    <Category("Design")> _
  <Description("")> _
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
  <Browsable(True)> _
  <EditorBrowsable(EditorBrowsableState.Always)> _
   Public Property LastChangedBy As String

    ''' <summary>
    ''' When True, closing the form first asks the user to confirm.
    ''' </summary>
    Public Property AskBeforeClose As Boolean

#End Region

    Protected FormState As AppUtility.enmFormState


    ''' <summary>
    ''' Closing goes ahead only on Yes; No, Cancel or dismissing the prompt sets e.Cancel. The base
    ''' call comes after it, so FormClosing handlers see the updated flag.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If AskBeforeClose Then
            e.Cancel = Not (AppUtility.FMessage("آیا این پنجره بسته شود ؟", "خروج", FMessegeBoxIcons.Question, FMessegeBoxButtons.YesNoCancel) = Windows.Forms.DialogResult.Yes)
        End If
        MyBase.OnFormClosing(e)
    End Sub

End Class
