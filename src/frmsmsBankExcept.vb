''' <summary>
''' Edits the smsBankExcept table's fldShomareHesab values in the dg grid. Loading lists id and
''' fldShomareHesab ordered by id, a cell edit updates or inserts, and the delete column removes the
''' current row. Each change passes SQL text to Class1, and inserts and deletes reload the grid.
''' </summary>
Public Class frmsmsBankExcept
    Private Sub coldelete_Click(sender As Object, e As EventArgs) Handles coldelete.Click
        ' Does nothing when no row is selected or its id is not numeric, such as the blank new
        ' row.
        If dg.CurrentRow Is Nothing OrElse Not IsNumeric(dg.CurrentRow.Cells("id").Value) Then Exit Sub
        Dim cls As New Class1
        cls.gAp(String.Format("delete from smsBankExcept where id={0}",
                              dg.CurrentRow.Cells("id").Value))
        LoadDg()
    End Sub


    Private Sub dg_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dg.CellValueChanged
        If (e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0) Then
            Dim newValue = If(dg.Rows(e.RowIndex).Cells(e.ColumnIndex).Value IsNot Nothing, dg.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString(), "")
            ' A row with a numeric id is updated in place. Any other row, such as a newly typed
            ' one, is inserted, and the grid is then reloaded so it shows the new id.
            If IsNumeric(newValue) OrElse IsNumeric(dg.Rows(e.RowIndex).Cells("id").Value) Then
                If IsNumeric(dg.Rows(e.RowIndex).Cells("id").Value) Then
                    UpdateChanged(dg.Rows(e.RowIndex).Cells("id").Value, newValue)
                Else
                    SaveChanged(newValue)
                    LoadDg()
                End If
            Else
                SaveChanged(newValue)
                LoadDg()
            End If
        End If
        
    End Sub

    Private Sub SaveChanged(ShomareHesab)
        Dim cls As New Class1
        ' Doubling single quotes keeps a value like O'Neil inside the quoted literal as O''Neil.
        cls.gAp(String.Format("INSERT INTO smsBankExcept
                         (fldShomareHesab)
                VALUES ('{0}')", Replace(CStr(ShomareHesab), "'", "''")))
    End Sub

    Private Sub UpdateChanged(ID, NewShomareHesab)
        Dim cls As New Class1
        cls.gAp(String.Format("update smsBankExcept set fldShomareHesab='{0}' where id={1}", Replace(CStr(NewShomareHesab), "'", "''"), ID))
       

    End Sub
    Private Sub LoadDg()
        Dim cls As New Class1
        dg.DataSource = cls.GDtTB("SELECT id,fldShomareHesab FROM smsBankExcept order by id")

    End Sub

    Private Sub frmsmsBankExcept_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadDg()
    End Sub
End Class
