Imports System.Net
Imports rentetra

''' <summary>frmSupportApi against the support API stand-in, as a user works it.</summary>
<Collection("App")>
Public Class SupportApiTests

    ''' <summary>
    ''' Mobile numbers differ by name length, so "علی" with 3 characters gives "09120000003".
    ''' </summary>
    Private Shared Sub Save(form As frmSupportApi, name As String)
        form.txtName.Text = name
        form.txtSemat.SelectedIndex = 1
        form.txtMobile.Text = "0912000000" & name.Length
        form.btnSave.PerformClick()
    End Sub

    Private Shared Function Rows(form As frmSupportApi) As String()
        ' Projects each bound SupportItem to "row number:name" so that order and numbering can be
        ' compared as one array.
        Return form.dgvLevels.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, frmSupportApi.SupportItem)).
            Select(Function(i) i.FldRowNo & ":" & i.FldName).ToArray()
    End Function

    Private Shared Sub Pick(form As frmSupportApi, row As Integer)
        ' Setting the current cell selects the row that the update and delete buttons then act on
        ' in this test.
        form.dgvLevels.CurrentCell = form.dgvLevels.Rows(row).Cells(1)
    End Sub

    Private Shared Sub Click(form As frmSupportApi, column As String, row As Integer)
        ' Grid cells have no PerformClick, so the protected OnCellContentClick is raised by name
        ' with the index of the named button column.
        Raise(form.dgvLevels, "OnCellContentClick", New DataGridViewCellEventArgs(form.dgvLevels.Columns(column).Index, row))
    End Sub

    <Fact>
    Public Sub ContactsAreSavedEditedMovedAndDeletedThroughTheApi()
        Using form As New frmSupportApi, box As New BoxAnswer(DialogResult.Yes)
            form.Show()
            ' Processes pending messages after Show before the first save is attempted.
            Application.DoEvents()
            For Each name In {"علی", "رضا", "مریم"}
                Save(form, name)
            Next
            ' Row numbers start at 1 and follow save order.
            Assert.Equal({"1:علی", "2:رضا", "3:مریم"}, Rows(form))
            Pick(form, 1)
            form.txtName.Text = "رضا کریمی"
            form.btnUpdate.PerformClick()
            ' Moving row 1 up swaps it with row 0, and the renumbering puts the edited name first.
            Click(form, "MoveUp", 1)
            Assert.Equal({"1:رضا کریمی", "2:علی", "3:مریم"}, Rows(form))
            ' Moving the new row 1, "علی", down swaps it with "مریم".
            Click(form, "MoveDown", 1)
            Assert.Equal({"1:رضا کریمی", "2:مریم", "3:علی"}, Rows(form))
            Pick(form, 0)
            ' Deleting row 0 renumbers the remaining two from 1.
            form.btnDelete.PerformClick()
            Assert.Equal({"1:مریم", "2:علی"}, Rows(form))
            Assert.Equal("سطح پشتیبانی شما vip", form.lblSupportLevel.Text)
            Assert.Equal(Color.FromArgb(210, 245, 220), form.dgvLevels.Rows(1).DefaultCellStyle.BackColor)

            ' A field left empty warns, and nothing is sent.
            box.Texts.Clear()
            form.txtName.Text = ""
            form.btnSave.PerformClick()
            Assert.Equal({"خطا: همه فیلدها الزامی هستند."}, box.Texts)
            Assert.Equal(2, Rows(form).Length)

            ' An error status from the API is shown, and the list stays as it was.
            box.Texts.Clear()
            Pick(form, 1)
            ' Deletes the second item directly through the API by its Id, so the form's following
            ' update targets a record that no longer exists.
            Dim deleted = WebRequest.Create(rentetra.My.MySettings.Default.SupportApiUrl & "api/levelsupport/" & CType(form.dgvLevels.Rows(1).DataBoundItem, frmSupportApi.SupportItem).Id)
            deleted.Method = "DELETE"
            ' Closing the response releases its connection.
            deleted.GetResponse().Close()
            form.btnUpdate.PerformClick()
            ' The NotFound status from the API is shown, and the grid keeps both rows.
            Assert.Equal({"Level Support: خطا در ویرایش: NotFound"}, box.Texts)
            Assert.Equal({"1:مریم", "2:علی"}, Rows(form))
        End Using
    End Sub

    <Fact>
    Public Sub CountAndLevelOfANoghreCustomer()
        ' This shared setting changes the support level that is reported; the App collection keeps
        ' these tests from running in parallel, and Finally restores "1001" for the other tests.
        rentetra.My.MySettings.Default("CodeMoshtari") = "1002"
        Try
            Using form As New frmSupportApi, box As New BoxAnswer(DialogResult.OK)
                form.Show()
                Application.DoEvents()
                For Each name In {"الف", "ب", "پ", "ت"}
                    Save(form, name)
                Next
                Assert.Equal("سطح پشتیبانی شما نقره‌ای", form.lblSupportLevel.Text)
                ' With four contacts at this level, only the first three rows get the green back
                ' color.
                Assert.Equal({True, True, True, False}, form.dgvLevels.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.DefaultCellStyle.BackColor = Color.FromArgb(210, 245, 220)))
                ' With no argument, the count uses the configured customer code "1002".
                Dim info = form.counttellsupport()
                Assert.Equal(4, info.TellCount)
                Assert.Equal("noghre", info.Level)
                ' A customer code with no saved contacts gives a count of 0.
                Assert.Equal(0, form.counttellsupport("9999").TellCount)
            End Using
        Finally
            rentetra.My.MySettings.Default("CodeMoshtari") = "1001"
        End Try
    End Sub
End Class
