' Reads and writes dBase IV files through the Jet OLE DB provider, keeping one shared connection
' in the module. getdbasetable and InsertTableDbf each call OpendBConnection with the given
' address first, which replaces that connection, and then run their SQL on it. A failure in either
' one shows a message box with the error and the SQL text, then ends the whole application.
Imports System.Data.OleDb

Module moNewTypeToConnectForDBF
    Public dBaseConnection As OleDbConnection

    Public Function getdbasetable(ByVal SqlString As String, ByVal Adress As String) As DataTable
        Dim dt77 As New DataTable()
        Try
            OpendBConnection(Adress)
            Dim dabasecmd As New OleDbCommand(SqlString, dBaseConnection)
            Dim da333 As New OleDbDataAdapter
            da333.SelectCommand = dabasecmd
            da333.Fill(dt77)
            Return dt77
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + SqlString, MsgBoxStyle.Critical, "Error")
            End
        End Try
        Return dt77
    End Function

    Public Sub InsertTableDbf(ByVal SqlString As String, ByVal Adress As String)
        Try
            OpendBConnection(Adress)
            Dim dabasecmd As New OleDbCommand(SqlString, dBaseConnection)
            Dim da333 As New OleDbDataAdapter
            da333.SelectCommand = dabasecmd
            ' ExecuteNonQuery runs the statement directly; the adapter only holds the command.
            da333.SelectCommand.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + SqlString, MsgBoxStyle.Critical, "Error")
            End
        End Try
    End Sub

    Public Sub OpendBConnection(ByVal Adress)
        Try
            Dim AdressDBF As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Adress & ";Extended Properties=dBase IV"
            ' A new connection replaces the shared one on every call, so its state is always
            ' Closed at the check below. The one it replaces is closed first.
            dBaseConnection?.Close()
            dBaseConnection = New OleDbConnection(AdressDBF)
            If dBaseConnection.State = ConnectionState.Closed Then dBaseConnection.Open()
        Catch ex As Exception
            ' Open failures are only reported here, so the caller goes on with an unopened
            ' connection, and its command then fails into the caller's own handler.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub
End Module
