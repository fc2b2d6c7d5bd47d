' Stand-in for the FMessegeBox library (a right-to-left Farsi message box), which no package
' registry serves: the members rentetra calls, as a plain modal Windows Forms dialog.

''' <summary>The same values as MessageBoxButtons.</summary>
Public Enum FMessegeBoxButtons
    OK = 0
    OKCancel = 1
    AbortRetryIgnore = 2
    YesNoCancel = 3
    YesNo = 4
    RetryCancel = 5
End Enum

Public Enum FMessegeBoxIcons
    None
    [Error]
    Information
    Question
    Warning
End Enum

Public Class FarsiMessegeBox

    ''' <summary>Shows text right to left with the buttons asked for and returns the one pressed.</summary>
    Public Shared Function Show(text As String, caption As String, buttons As FMessegeBoxButtons, icon As FMessegeBoxIcons) As DialogResult
        Dim results = {({DialogResult.OK}), ({DialogResult.OK, DialogResult.Cancel}),
            ({DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}),
            ({DialogResult.Yes, DialogResult.No, DialogResult.Cancel}),
            ({DialogResult.Yes, DialogResult.No}), ({DialogResult.Retry, DialogResult.Cancel})}(buttons)
        Dim captions As New Dictionary(Of DialogResult, String) From {
            {DialogResult.OK, "تایید"}, {DialogResult.Cancel, "انصراف"}, {DialogResult.Abort, "لغو"},
            {DialogResult.Retry, "تلاش دوباره"}, {DialogResult.Ignore, "نادیده گرفتن"},
            {DialogResult.Yes, "بله"}, {DialogResult.No, "خیر"}}
        Dim icons = {Nothing, SystemIcons.Error, SystemIcons.Information, SystemIcons.Question, SystemIcons.Warning}

        Using box As New Form With {.Text = caption, .RightToLeft = RightToLeft.Yes, .RightToLeftLayout = True,
                .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .ClientSize = New Size(360, 130)}
            Dim buttonBar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40}
            For Each result In results
                Dim btn As New Button With {.Text = captions(result), .DialogResult = result, .Width = 90}
                buttonBar.Controls.Add(btn)
                If box.AcceptButton Is Nothing Then box.AcceptButton = btn
            Next
            If results.Contains(DialogResult.Cancel) Then box.CancelButton = buttonBar.Controls(buttonBar.Controls.Count - 1)
            box.Controls.Add(New Label With {.Text = text, .Dock = DockStyle.Fill, .Padding = New Padding(10),
                .TextAlign = ContentAlignment.MiddleRight})
            If icons(icon) IsNot Nothing Then
                box.Controls.Add(New PictureBox With {.Image = icons(icon).ToBitmap(), .Dock = DockStyle.Right,
                    .Width = 48, .SizeMode = PictureBoxSizeMode.CenterImage})
            End If
            box.Controls.Add(buttonBar)
            Return box.ShowDialog()
        End Using
    End Function

End Class
