Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Web.Script.Serialization
''' <summary>
''' Form that lists, adds, edits, deletes and reorders the support contacts of one customer code
''' through a JSON REST API, and shows a support-level label and row highlighting derived from that
''' level. The customer code is taken from My.Settings.CodeMoshtari first and from the read-only
''' text box only when the setting is blank, a fallback repeated in most handlers.
''' </summary>
Public Class frmSupportApi
    Inherits frmBaseForm

    ''' <summary>
    ''' Grid-bound row model; the grid builds its columns from these property names, which
    ''' ApplyGridHeaders relies on, and the same object is serialized as the POST and PUT body.
    ''' </summary>
    Public Class SupportItem
        Public Property Id As Long
        Public Property FldRowNo As Integer
        Public Property FldCodeMoshtari As String
        Public Property FldName As String
        Public Property FldSemat As String
        Public Property FldMobile As String
        Public Property FldLevel As String
    End Class

    Public Class SupportTellCountInfo
        Public Property TellCount As Integer
        Public Property Level As String
    End Class

    ''' <summary>
    ''' Result of SendApi: the HTTP status and the raw body text, filled for error statuses as well
    ''' as successful ones.
    ''' </summary>
    Private Class ApiResponse
        Public Property StatusCode As HttpStatusCode
        Public Property Content As String

        ''' <summary>
        ''' Counts any 2xx status as success, so 200, 201 and 204 all pass while 199 and 300 fail.
        ''' </summary>
        Public ReadOnly Property IsSuccessStatusCode As Boolean
            Get
                Dim code = CInt(StatusCode)
                Return code >= 200 AndAlso code <= 299
            End Get
        End Property
    End Class

    Private ReadOnly _apiBaseUrl As String = My.Settings.SupportApiUrl
    ''' <summary>
    ''' When this is blank, SendApi sends no Authorization header.
    ''' </summary>
    Private ReadOnly _apiToken As String = "YOUR_API_TOKEN"
    Private ReadOnly _serializer As New JavaScriptSerializer()
    ''' <summary>
    ''' Rows of the last successful load; it is replaced, not mutated, on each load, and the grid is
    ''' bound to it.
    ''' </summary>
    Private _currentItems As New List(Of SupportItem)()
    ''' <summary>
    ''' Id of the row whose values are in the edit boxes; 0 or less means nothing is selected, which
    ''' blocks update and delete.
    ''' </summary>
    Private _selectedId As Long = 0
    ''' <summary>
    ''' Set by LoadByCode around rebinding so that SelectionChanged events raised by the grid do not
    ''' overwrite the edit boxes.
    ''' </summary>
    Private _suppressSelectionSync As Boolean = False
    ''' <summary>
    ''' Level resolved by the last UpdateSupportLevelLabel call; ApplySupportLevelRowColors reads
    ''' it, so the label must be updated before the colors.
    ''' </summary>
    Private strlevel As String = String.Empty

    ''' <summary>
    ''' Shape used to deserialize the GET list response; LoadByCode copies each one into a
    ''' SupportItem field by field.
    ''' </summary>
    Public Class SupportItemDto
        Public Property id As Long
        Public Property fldRowNo As Integer
        Public Property fldCodeMoshtari As String
        Public Property fldName As String
        Public Property fldSemat As String
        Public Property fldMobile As String
        Public Property fldLevel As String
    End Class

    Public Sub New()
        InitializeComponent()
        ' The boxes are filled before the handlers below are attached, so this assignment does not
        ' raise the filter TextChanged handler.
        If Not String.IsNullOrWhiteSpace(My.Settings.CodeMoshtari) Then
            txtCodeMoshtari.Text = My.Settings.CodeMoshtari.Trim()
            txtFilterCode.Text = txtCodeMoshtari.Text

        End If
        ' With the code box read-only, txtFilterCode_TextChanged returns without loading.
        txtCodeMoshtari.ReadOnly = True
        AddHandler Me.Shown, AddressOf frmSupportApi_Shown
        AddHandler btnSave.Click, AddressOf btnSave_Click
        AddHandler btnUpdate.Click, AddressOf btnUpdate_Click
        AddHandler btnDelete.Click, AddressOf btnDelete_Click
        AddHandler txtFilterCode.TextChanged, AddressOf txtFilterCode_TextChanged
        AddHandler txtCodeMoshtari.Validating, AddressOf txtCodeMoshtari_Validating
        AddHandler dgvLevels.SelectionChanged, AddressOf dgvLevels_SelectionChanged
        AddHandler dgvLevels.CellContentClick, AddressOf dgvLevels_CellContentClick
    End Sub

    ''' <summary>
    ''' Runs the first load after the form is visible, with selection sync suppressed so no row is
    ''' picked and the edit boxes stay empty.
    ''' </summary>
    Private Sub frmSupportApi_Shown(sender As Object, e As EventArgs)
        Dim codeToLoad = My.Settings.CodeMoshtari
        If String.IsNullOrWhiteSpace(codeToLoad) Then
            codeToLoad = txtCodeMoshtari.Text.Trim()
        End If
        If String.IsNullOrWhiteSpace(codeToLoad) Then
            Return
        End If
        LoadByCode(codeToLoad, True)
    End Sub
    ''' <summary>
    ''' Sends one request relative to the configured base URL and returns status plus body; a
    ''' relativeUrl without a leading slash is appended to the base path, while one starting with a
    ''' slash replaces it.
    ''' </summary>
    Private Function SendApi(method As String, relativeUrl As String, Optional jsonBody As String = Nothing) As ApiResponse
        Dim baseUri = New Uri(_apiBaseUrl)
        Dim requestUri = New Uri(baseUri, relativeUrl)
        Dim request = CType(WebRequest.Create(requestUri), HttpWebRequest)
        request.Method = method
        request.Accept = "application/json"
        ' 30000 ms covers both obtaining the response and the later stream reads.
        request.Timeout = 30000
        request.ReadWriteTimeout = 30000
        If Not String.IsNullOrWhiteSpace(_apiToken) Then
            request.Headers(HttpRequestHeader.Authorization) = "Bearer " & _apiToken
        End If

        ' The body is written only when given, so GET and DELETE calls send no content.
        If jsonBody IsNot Nothing Then
            Dim bytes = Encoding.UTF8.GetBytes(jsonBody)
            request.ContentType = "application/json"
            request.ContentLength = bytes.Length
            Using stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If

        Try
            Using response = CType(request.GetResponse(), HttpWebResponse)
                Return ReadApiResponse(response)
            End Using
        Catch ex As WebException
            Dim httpResponse = TryCast(ex.Response, HttpWebResponse)
            If httpResponse IsNot Nothing Then
                Using httpResponse
                    Return ReadApiResponse(httpResponse)
                End Using
            End If
            ' Failures with no response at all, such as a timeout or a connection error, are
            ' rethrown to the caller.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole body as UTF-8 text; a missing stream leaves Content as an empty string.
    ''' </summary>
    Private Function ReadApiResponse(response As HttpWebResponse) As ApiResponse
        Dim content = String.Empty
        Dim responseStream = response.GetResponseStream()
        If responseStream IsNot Nothing Then
            Using reader = New StreamReader(responseStream, Encoding.UTF8)
                content = reader.ReadToEnd()
            End Using
        End If
        Return New ApiResponse() With {
            .StatusCode = response.StatusCode,
            .Content = content
        }
    End Function
    ''' <summary>
    ''' Adds a new contact; all four fields must be non-blank, and the level is always sent as an
    ''' empty string.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        Dim code = My.Settings.CodeMoshtari
        If String.IsNullOrWhiteSpace(code) Then
            code = txtCodeMoshtari.Text.Trim()
        End If
        Dim name = txtName.Text.Trim()
        Dim semat = txtSemat.Text.Trim()
        Dim mobile = txtMobile.Text.Trim()
        Dim level = String.Empty
        If String.IsNullOrWhiteSpace(code) OrElse String.IsNullOrWhiteSpace(name) OrElse String.IsNullOrWhiteSpace(semat) OrElse String.IsNullOrWhiteSpace(mobile) Then
            MessageBox.Show("همه فیلدها الزامی هستند.", "خطا", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' New row number is one past the highest loaded number, e.g. loaded numbers 1, 2 and 4
        ' give 5, and an empty list gives 1.
        Dim nextRowNo = If(_currentItems.Count = 0, 1, _currentItems.Max(Function(i) i.FldRowNo) + 1)
        Dim entity As New SupportItem() With {
            .FldCodeMoshtari = code,
            .FldRowNo = nextRowNo,
            .FldName = name,
            .FldSemat = semat,
            .FldMobile = mobile,
            .FldLevel = level
        }
        Try
            Dim json = _serializer.Serialize(entity)
            Dim response = SendApi("POST", "api/levelsupport", json)
            If Not response.IsSuccessStatusCode Then
                MessageBox.Show("خطا در ذخیره: " & response.StatusCode.ToString(), "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            MessageBox.Show("ذخیره شد.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Keeps the code box, clears the rest and resets _selectedId so a later update cannot
            ' hit the previous row.
            ClearInputs(True)
            txtName.Focus()
            ' Reload with suppression so the new list appears without auto-filling the
            ' just-cleared boxes.
            LoadByCode(code.Trim(), True)
        Catch ex As Exception
            MessageBox.Show("خطا در ذخیره: " & ex.Message, "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the selected contact through PUT to its id, keeping its current row number.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs)
        If _selectedId <= 0 Then
            MessageBox.Show("رکوردی برای ویرایش انتخاب نشده است.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim code = My.Settings.CodeMoshtari
        If String.IsNullOrWhiteSpace(code) Then
            code = txtCodeMoshtari.Text.Trim()
        End If
        Dim name = txtName.Text.Trim()
        Dim semat = txtSemat.Text.Trim()
        Dim mobile = txtMobile.Text.Trim()
        Dim level = String.Empty
        If String.IsNullOrWhiteSpace(code) OrElse String.IsNullOrWhiteSpace(name) OrElse String.IsNullOrWhiteSpace(semat) OrElse String.IsNullOrWhiteSpace(mobile) Then
            MessageBox.Show("همه فیلدها الزامی هستند.", "خطا", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim current = _currentItems.FirstOrDefault(Function(i) i.Id = _selectedId)
        ' If the id is no longer in the loaded list the row number falls back to 1.
        Dim rowNo = If(current Is Nothing, 1, current.FldRowNo)
        Dim entity As New SupportItem() With {
            .Id = _selectedId,
            .FldCodeMoshtari = code,
            .FldRowNo = rowNo,
            .FldName = name,
            .FldSemat = semat,
            .FldMobile = mobile,
            .FldLevel = level
        }
        Try
            Dim json = _serializer.Serialize(entity)
            Dim response = SendApi("PUT", "api/levelsupport/" & _selectedId.ToString(), json)
            If Not response.IsSuccessStatusCode Then
                MessageBox.Show("خطا در ویرایش: " & response.StatusCode.ToString(), "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            ' Reload without suppression, so selection events raised while rebinding may refill
            ' the edit boxes.
            LoadByCode(code.Trim(), False)
            MessageBox.Show("ویرایش انجام شد.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("خطا در ویرایش: " & ex.Message, "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected contact after a Yes confirmation, then closes the gap in row numbers.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs)
        If _selectedId <= 0 Then
            MessageBox.Show("رکوردی برای حذف انتخاب نشده است.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim result = MessageBox.Show("آیا از حذف این رکورد مطمئن هستید؟", "تایید حذف", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result <> DialogResult.Yes Then
            Return
        End If
        Try
            Dim response = SendApi("DELETE", "api/levelsupport/" & _selectedId.ToString())
            If Not response.IsSuccessStatusCode Then
                MessageBox.Show("خطا در حذف: " & response.StatusCode.ToString(), "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            ClearInputs(True)
            Dim code = My.Settings.CodeMoshtari
            If String.IsNullOrWhiteSpace(code) Then
                ' Unlike save and update, the fallback here is the filter box, not the code box.
                code = txtFilterCode.Text.Trim()
            End If
            ' The first reload refreshes _currentItems, which ResequenceCurrent reads; the second
            ' shows the renumbered rows.
            LoadByCode(code, True)
            ResequenceCurrent(code)
            LoadByCode(code, True)
            MessageBox.Show("حذف انجام شد.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("خطا در حذف: " & ex.Message, "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Filtering only reloads while the code box is editable; the constructor makes it read-only.
    ''' </summary>
    Private Sub txtFilterCode_TextChanged(sender As Object, e As EventArgs)
        If txtCodeMoshtari.ReadOnly Then
            Return
        End If
        LoadByCode(txtFilterCode.Text.Trim())
    End Sub

    ''' <summary>
    ''' Reloads the grid for the resolved code when the code box is validated; a blank code leaves
    ''' the grid untouched.
    ''' </summary>
    Private Sub txtCodeMoshtari_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim code = My.Settings.CodeMoshtari
        If String.IsNullOrWhiteSpace(code) Then
            code = txtCodeMoshtari.Text.Trim()
        End If
        If String.IsNullOrWhiteSpace(code) Then
            Return
        End If
        LoadByCode(code, True)
    End Sub

    ''' <summary>
    ''' Fetches all contacts for a code, rebinds the grid, adds the move buttons and headers, then
    ''' refreshes the level label and row colors in that order. A blank code clears the grid and the
    ''' list instead of calling the API.
    ''' </summary>
    Private Sub LoadByCode(code As String, Optional suppressSelectionSync As Boolean = False)
        If String.IsNullOrWhiteSpace(code) Then
            dgvLevels.DataSource = Nothing
            _currentItems.Clear()
            UpdateSupportLevelLabel(code)
            Return
        End If
        Try
            ' Set before any rebinding; the Finally block clears it again on every exit, including
            ' the early return on an error status.
            _suppressSelectionSync = suppressSelectionSync
            ' The code is URL-escaped so spaces or symbols survive in the query string.
            Dim response = SendApi("GET", "api/levelsupport?code=" & Uri.EscapeDataString(code))
            If Not response.IsSuccessStatusCode Then
                MessageBox.Show("خطا در خواندن: " & response.StatusCode.ToString(), "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            Dim json = response.Content
            ' A null result, e.g. from a "null" body, leaves an empty list bound instead of
            ' failing.
            Dim dtos = _serializer.Deserialize(Of List(Of SupportItemDto))(json)
            _currentItems = New List(Of SupportItem)()
            If dtos IsNot Nothing Then
                For Each dto In dtos
                    _currentItems.Add(New SupportItem() With {
                        .Id = dto.id,
                        .FldRowNo = dto.fldRowNo,
                        .FldCodeMoshtari = dto.fldCodeMoshtari,
                        .FldName = dto.fldName,
                        .FldSemat = dto.fldSemat,
                        .FldMobile = dto.fldMobile,
                        .FldLevel = dto.fldLevel
                    })
                Next
            End If
            dgvLevels.DataSource = _currentItems
            ' Hides a column named id if the grid has one.
            If dgvLevels.Columns.Contains("id") Then
                dgvLevels.Columns("id").Visible = False
            End If
            EnsureMoveColumns()
            ApplyGridHeaders()
            UpdateSupportLevelLabel(code)
            ApplySupportLevelRowColors()
            ' Clearing selection and the current cell leaves no row chosen, so the edit boxes stay
            ' as they were.
            If suppressSelectionSync Then
                dgvLevels.ClearSelection()
                dgvLevels.CurrentCell = Nothing
            End If
        Catch ex As Exception
            MessageBox.Show("خطا در خواندن: " & ex.Message, "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _suppressSelectionSync = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns how many contacts of a code have a mobile number plus the support level, without
    ''' touching the grid. Unlike LoadByCode it throws on an error status, which showcounttell
    ''' catches.
    ''' </summary>
    Public Function counttellsupport(Optional code As String = "") As SupportTellCountInfo
        Dim result As New SupportTellCountInfo()
        If String.IsNullOrWhiteSpace(code) Then
            code = My.Settings.CodeMoshtari
        End If
        If String.IsNullOrWhiteSpace(code) Then
            code = txtCodeMoshtari.Text.Trim()
        End If
        If String.IsNullOrWhiteSpace(code) Then
            Return result
        End If
        ' The level endpoint is asked first and is kept only when the list has no level on its
        ' lowest-numbered row.
        result.Level = GetSupportLevelType(code)
        Dim response = SendApi("GET", "api/levelsupport?code=" & Uri.EscapeDataString(code.Trim()))
        If Not response.IsSuccessStatusCode Then
            Throw New ApplicationException("خطا در خواندن اطلاعات پشتیبانی: " & response.StatusCode.ToString())
        End If
        Dim json = response.Content
        Dim dtos = _serializer.Deserialize(Of List(Of SupportItemDto))(json)
        If dtos Is Nothing OrElse dtos.Count = 0 Then
            Return result
        End If
        ' Entries with a blank mobile are not counted, e.g. three contacts with one blank mobile
        ' give 2.
        result.TellCount = dtos.Where(Function(i) Not String.IsNullOrWhiteSpace(i.fldMobile)).Count()
        ' Ties in row number are broken by id, the same ordering UpdateSupportLevelLabel uses.
        Dim firstItem = dtos.OrderBy(Function(i) i.fldRowNo).ThenBy(Function(i) i.id).FirstOrDefault()
        Dim level = If(firstItem IsNot Nothing, If(firstItem.fldLevel, String.Empty), String.Empty)
        If Not String.IsNullOrWhiteSpace(level) Then
            result.Level = level
        ElseIf String.IsNullOrWhiteSpace(result.Level) Then
            result.Level = GetSupportLevelType(code)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Public entry point that shows the count and level in a message box, with any failure
    ''' reported rather than thrown.
    ''' </summary>
    Public Sub showcounttell()
        Try
            Dim info = counttellsupport()
            Dim tellCount = info.TellCount
            Dim level = info.Level
            MessageBox.Show("تعداد شماره تماس: " & tellCount.ToString() & Environment.NewLine & "سطح: " & level, "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("خطا در خواندن اطلاعات پشتیبانی: " & ex.Message, "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected grid row into the edit boxes and records its id for update and delete;
    ''' it does nothing while LoadByCode suppresses sync or when no bound SupportItem is selected.
    ''' </summary>
    Private Sub dgvLevels_SelectionChanged(sender As Object, e As EventArgs)
        If _suppressSelectionSync Then
            Return
        End If
        If dgvLevels.SelectedRows.Count = 0 Then
            Return
        End If
        Dim row = dgvLevels.SelectedRows(0)
        Dim item = TryCast(row.DataBoundItem, SupportItem)
        If item Is Nothing Then
            Return
        End If
        txtCodeMoshtari.Text = item.FldCodeMoshtari
        txtName.Text = item.FldName
        txtSemat.Text = item.FldSemat
        txtMobile.Text = item.FldMobile
        _selectedId = item.Id
    End Sub

    ''' <summary>
    ''' Header clicks have RowIndex -1 and are ignored; only the two button columns added by
    ''' EnsureMoveColumns trigger a move.
    ''' </summary>
    Private Sub dgvLevels_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then
            Return
        End If
        Dim columnName = dgvLevels.Columns(e.ColumnIndex).Name
        If columnName = "MoveUp" Then
            MoveSelectedRow(e.RowIndex, -1)
        ElseIf columnName = "MoveDown" Then
            MoveSelectedRow(e.RowIndex, 1)
        End If
    End Sub

    ''' <summary>
    ''' Swaps the row numbers of the clicked row and its neighbour on the server, then reloads and
    ''' selects the destination position. Moving the top row up or the bottom row down is a no-op.
    ''' </summary>
    Private Sub MoveSelectedRow(ByVal currentIndex As Integer, ByVal offset As Integer)
        Dim targetIndex = currentIndex + offset
        If targetIndex < 0 OrElse targetIndex >= dgvLevels.Rows.Count Then
            Return
        End If
        Dim currentItem = TryCast(dgvLevels.Rows(currentIndex).DataBoundItem, SupportItem)
        Dim targetItem = TryCast(dgvLevels.Rows(targetIndex).DataBoundItem, SupportItem)
        If currentItem Is Nothing OrElse targetItem Is Nothing Then
            Return
        End If
        Try
            ' Only the two row numbers are sent, not the ids, so the server identifies the rows by
            ' code and row number.
            Dim swapped = SwapRowNo(currentItem.FldCodeMoshtari, currentItem.FldRowNo, targetItem.FldRowNo)
            If Not swapped Then
                Return
            End If
        Catch ex As Exception
            MessageBox.Show("خطا در جابه‌جایی: " & ex.Message, "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Reloaded without suppression, then the row at the target index is selected so the edit
        ' boxes follow it.
        LoadByCode(currentItem.FldCodeMoshtari)
        If targetIndex >= 0 AndAlso targetIndex < dgvLevels.Rows.Count Then
            dgvLevels.Rows(targetIndex).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Asks the server to exchange two row numbers within one customer code; it returns False after
    ''' showing a message on a blank code or a non-2xx status, and a transport exception propagates
    ''' to the caller.
    ''' </summary>
    Private Function SwapRowNo(ByVal code As String, ByVal currentRowNo As Integer, ByVal targetRowNo As Integer) As Boolean
        If String.IsNullOrWhiteSpace(code) Then
            MessageBox.Show("خطا در جابه‌جایی: کد مشتری نامعتبر است.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Dim payload = New With {
            .Code = code,
            .CurrentRowNo = currentRowNo,
            .TargetRowNo = targetRowNo
        }
        Dim json = _serializer.Serialize(payload)
        Dim response = SendApi("PUT", "api/levelsupport/rowno/swap", json)
        If Not response.IsSuccessStatusCode Then
            MessageBox.Show("خطا در جابه‌جایی: " & response.StatusCode.ToString(), "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Renumbers the loaded rows to 1, 2, 3 in their current order by calling SwapRowNo for each
    ''' row whose number differs, e.g. numbers 1, 3 and 4 lead to swaps 3 with 2, then 4 with 3. It
    ''' stops at the first failed swap, and it reads _currentItems, so a fresh load must come before
    ''' it.
    ''' </summary>
    Private Sub ResequenceCurrent(ByVal code As String)
        If String.IsNullOrWhiteSpace(code) Then
            Return
        End If
        Dim ordered = _currentItems.OrderBy(Function(i) i.FldRowNo).ThenBy(Function(i) i.Id).ToList()
        Dim expected = 1
        For Each item In ordered
            If item.FldRowNo <> expected Then
                Dim swapped = SwapRowNo(item.FldCodeMoshtari, item.FldRowNo, expected)
                If Not swapped Then
                    Exit For
                End If
            End If
            expected += 1
        Next
    End Sub
    ''' <summary>
    ''' Adds the up and down button columns once; later calls see MoveUp already present and return,
    ''' so reloads do not duplicate them.
    ''' </summary>
    Private Sub EnsureMoveColumns()
        If dgvLevels.Columns.Contains("MoveUp") Then
            Return
        End If
        Dim upColumn As New DataGridViewButtonColumn() With {
            .Name = "MoveUp",
            .HeaderText = "▲",
            .Text = "▲",
            .UseColumnTextForButtonValue = True,
            .Width = 40
        }
        Dim downColumn As New DataGridViewButtonColumn() With {
            .Name = "MoveDown",
            .HeaderText = "▼",
            .Text = "▼",
            .UseColumnTextForButtonValue = True,
            .Width = 40
        }
        dgvLevels.Columns.Add(upColumn)
        dgvLevels.Columns.Add(downColumn)
    End Sub

    Private Sub ApplyGridHeaders()
        If dgvLevels.Columns.Contains("FldRowNo") Then
            dgvLevels.Columns("FldRowNo").HeaderText = "ردیف"
        End If
        If dgvLevels.Columns.Contains("FldCodeMoshtari") Then
            dgvLevels.Columns("FldCodeMoshtari").HeaderText = "کد مشتری"
        End If
        If dgvLevels.Columns.Contains("FldName") Then
            dgvLevels.Columns("FldName").HeaderText = "نام"
        End If
        If dgvLevels.Columns.Contains("FldSemat") Then
            dgvLevels.Columns("FldSemat").HeaderText = "سمت"
        End If
        If dgvLevels.Columns.Contains("FldMobile") Then
            dgvLevels.Columns("FldMobile").HeaderText = "موبایل"
        End If
        If dgvLevels.Columns.Contains("FldLevel") Then
            dgvLevels.Columns("FldLevel").HeaderText = "سطح"
        End If
    End Sub

    ''' <summary>
    ''' Resolves the level from the lowest-numbered loaded row, falling back to the level endpoint
    ''' when the list is empty or that row has no level, and stores it in strlevel. The label text
    ''' set in either branch is then overwritten by the final line with the display-name form.
    ''' </summary>
    Private Sub UpdateSupportLevelLabel(Optional code As String = "")
        If _currentItems.Count > 0 Then
            Dim first = _currentItems.OrderBy(Function(i) i.FldRowNo).ThenBy(Function(i) i.Id).FirstOrDefault()
            strlevel = If(first Is Nothing, String.Empty, If(first.FldLevel, String.Empty))

            If String.IsNullOrWhiteSpace(strlevel) Then
                strlevel = GetSupportLevelType(code)
            End If
            lblSupportLevel.Text = "سطح پشتیبانی شما " & strlevel
        Else
            strlevel = GetSupportLevelType(code)

            lblSupportLevel.Text = If(String.IsNullOrWhiteSpace(strlevel), "سطح پشتیبانی شما", "سطح پشتیبانی شما " & strlevel)
        End If
        lblSupportLevel.Text = GetSupportLevelLabelText(strlevel)
    End Sub

    Private Function GetSupportLevelLabelText(ByVal level As String) As String
        Dim displayName = GetSupportLevelDisplayName(level)
        If String.IsNullOrWhiteSpace(displayName) Then
            Return "سطح پشتیبانی شما"
        End If
        Return "سطح پشتیبانی شما " & displayName
    End Function

    ''' <summary>
    ''' Maps known spellings to one display name after lower-casing and turning U+200C and hyphens
    ''' into spaces, e.g. " Bronze" gives the Persian bronze name and "VIP" gives "vip"; unknown
    ''' values are returned trimmed but with their case kept.
    ''' </summary>
    Private Function GetSupportLevelDisplayName(ByVal level As String) As String
        If String.IsNullOrWhiteSpace(level) Then
            Return String.Empty
        End If
        Dim normalized = level.Trim().ToLowerInvariant().Replace(ChrW(&H200C).ToString(), " ").Replace("-", " ")
        If normalized = "vip" Then
            Return "vip"
        End If
        If normalized = "bronz" OrElse normalized = "bronze" OrElse normalized.Contains("برنز") Then
            Return "برنز"
        End If
        If normalized = "noghre" OrElse normalized = "silver" OrElse normalized.Contains("نقره") Then
            Return "نقره‌ای"
        End If
        Return level.Trim()
    End Function

    ''' <summary>
    ''' Colors the first rows green by grid position, not by row number, using the count from
    ''' strlevel; other rows get the grid defaults back so a lower level after a reload clears older
    ''' highlights.
    ''' </summary>
    Private Sub ApplySupportLevelRowColors()
        Dim highlightCount = GetSupportLevelHighlightCount(strlevel)
        For idx = 0 To dgvLevels.Rows.Count - 1
            Dim row = dgvLevels.Rows(idx)
            If row.IsNewRow Then
                Continue For
            End If
            If idx < highlightCount Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(210, 245, 220)
                row.DefaultCellStyle.SelectionBackColor = Color.FromArgb(82, 168, 104)
                row.DefaultCellStyle.ForeColor = Color.Black
                row.DefaultCellStyle.SelectionForeColor = Color.White
            Else
                row.DefaultCellStyle.BackColor = dgvLevels.DefaultCellStyle.BackColor
                row.DefaultCellStyle.SelectionBackColor = dgvLevels.DefaultCellStyle.SelectionBackColor
                row.DefaultCellStyle.ForeColor = dgvLevels.DefaultCellStyle.ForeColor
                row.DefaultCellStyle.SelectionForeColor = dgvLevels.DefaultCellStyle.SelectionForeColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Number of top rows to highlight for a level: 6 for vip, 3 for any silver spelling, and 0 for
    ''' bronze, blank or unknown values. Normalization is the same as in GetSupportLevelDisplayName,
    ''' e.g. "Silver" becomes "silver" and gives 3.
    ''' </summary>
    Private Function GetSupportLevelHighlightCount(ByVal level As String) As Integer
        If String.IsNullOrWhiteSpace(level) Then
            Return 0
        End If
        Dim normalized = level.Trim().ToLowerInvariant().Replace(ChrW(&H200C).ToString(), " ").Replace("-", " ")
        If normalized = "vip" Then
            Return 6
        End If
        If normalized = "noghre" OrElse normalized = "silver" OrElse normalized.Contains("نقره") Then
            Return 3
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Asks the dedicated level endpoint for a code, using the settings-then-text-box fallback; a
    ''' blank code or a non-2xx status gives an empty string, while transport exceptions still
    ''' propagate.
    ''' </summary>
    Private Function GetSupportLevelType(Optional code As String = "") As String
        If String.IsNullOrWhiteSpace(code) Then
            code = My.Settings.CodeMoshtari
        End If
        If String.IsNullOrWhiteSpace(code) Then
            code = txtCodeMoshtari.Text.Trim()
        End If
        If String.IsNullOrWhiteSpace(code) Then
            Return String.Empty
        End If
        Dim response = SendApi("GET", "api/levelsupport/getlevelsupporttype/" & Uri.EscapeDataString(code.Trim()))
        If Not response.IsSuccessStatusCode Then
            Return String.Empty
        End If
        Return ExtractSupportLevel(response.Content)
    End Function

    ''' <summary>
    ''' Accepts either JSON or plain text; a body that does not parse, such as vip without quotes,
    ''' is returned with surrounding double quotes stripped.
    ''' </summary>
    Private Function ExtractSupportLevel(ByVal json As String) As String
        If String.IsNullOrWhiteSpace(json) Then
            Return String.Empty
        End If
        Dim trimmed = json.Trim()
        Try
            Dim obj = _serializer.DeserializeObject(trimmed)
            Return ExtractSupportLevelValue(obj)
        Catch
            Return trimmed.Trim(""""c)
        End Try
    End Function

    ''' <summary>
    ''' Walks the deserialized JSON, where objects arrive as Dictionary(Of String, Object) and
    ''' arrays as Object(), and returns the first non-blank text found. Known level keys are tried
    ''' in order before any other value, so {"id":5,"level":"vip"} gives "vip", and
    ''' [{"type":"silver"}] gives "silver" through the array and then the object.
    ''' </summary>
    Private Function ExtractSupportLevelValue(ByVal value As Object) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        Dim textValue = TryCast(value, String)
        If textValue IsNot Nothing Then
            Return textValue.Trim()
        End If
        Dim dict = TryCast(value, Dictionary(Of String, Object))
        If dict IsNot Nothing Then
            Dim keys = New String() {"fldLevel", "FldLevel", "level", "Level", "supportLevel", "SupportLevel", "type", "Type", "fldType", "FldType"}
            For Each key In keys
                If dict.ContainsKey(key) Then
                    Dim candidate = ExtractSupportLevelValue(dict(key))
                    If Not String.IsNullOrWhiteSpace(candidate) Then
                        Return candidate
                    End If
                End If
            Next
            For Each item In dict.Values
                Dim candidate = ExtractSupportLevelValue(item)
                If Not String.IsNullOrWhiteSpace(candidate) Then
                    Return candidate
                End If
            Next
        End If
        Dim arr = TryCast(value, Object())
        If arr IsNot Nothing Then
            For Each item In arr
                Dim candidate = ExtractSupportLevelValue(item)
                If Not String.IsNullOrWhiteSpace(candidate) Then
                    Return candidate
                End If
            Next
        End If
        ' Scalars such as numbers or booleans end up as their string form, e.g. 3 gives "3"; an
        ' object or array with no non-blank value also falls through to here.
        Return Convert.ToString(value).Trim()
    End Function
    ''' <summary>
    ''' Empties the edit boxes and resets _selectedId, so update and delete require a new selection
    ''' afterwards.
    ''' </summary>
    Private Sub ClearInputs(Optional keepCode As Boolean = False)
        If Not keepCode Then
            txtCodeMoshtari.Text = String.Empty
        End If
        txtName.Text = String.Empty
        txtSemat.SelectedIndex = -1
        txtMobile.Text = String.Empty
        _selectedId = 0
    End Sub
End Class
