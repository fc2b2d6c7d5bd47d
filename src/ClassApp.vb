' Wraps SQL Server access and a keyboard shortcut for the application. ConnectServer keeps one
' connection and one adapter per instance. Each of its public methods calls Connect to open the
' connection with the string from the settings, runs one statement, then closes the connection in
' a Finally block so the next call can set the string and open it again. HotKeyManager hands out
' one shared instance, and its message filter opens a new frmCalculaitor when F5 is pressed.
' SqlHelper keeps a connection string, tests it on throwaway connections and reports the state of
' the connection it holds.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Text

Public Class ConnectServer
    ''' <summary>
    ''' GDtTB fills through this adapter, and Connect gives it a new SelectCommand on every call.
    ''' </summary>
    Dim MdtAp As New SqlDataAdapter
    Dim mCon As New SqlConnection
    Public gstrNameKarbar As String
    ''' <summary>
    ''' Must run before each command. ConnectionString can only be set while mCon is closed, which
    ''' holds because every caller closes it afterwards. Open raises an exception if the server
    ''' can't be reached.
    ''' </summary>
    Private Sub Connect()
        Dim MCmd As New SqlCommand
        mCon.ConnectionString = My.Settings.prilerix_cyvirioConnectionString
        mCon.Open()

        MCmd.Connection = mCon

        MdtAp.SelectCommand = MCmd
    End Sub

    Public Function GDtTB(strSql) As DataTable
        Dim Dt As New DataTable
        Connect()
        ' Set after Connect because Connect installs a new command with empty text.
        MdtAp.SelectCommand.CommandText = strSql
        ' Fill leaves a connection open when it was already open, so it is closed after it, on
        ' success or failure.
        Try
            MdtAp.Fill(Dt)
        Finally
            mCon.Close()
        End Try
        Return Dt
    End Function

    Public Sub gAp(ByVal strSql)
        Dim Ap As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Connect()

        ' Timeout is in seconds, so a statement may run for up to a minute.
        cmd.CommandTimeout = 60
        cmd.Connection = mCon
        Ap.SelectCommand = cmd
        Ap.SelectCommand.CommandText = strSql
        Try
            ' Runs strSql directly without reading any rows; the adapter only carries the command.
            Ap.SelectCommand.ExecuteNonQuery()
        Finally
            mCon.Close()
        End Try
    End Sub

    Public Function SendTable(Dt As DataTable, ByVal NameStored As String) As DataTable
        Connect()
        Dim cmd As New SqlCommand(NameStored)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = mCon
        ' The DataTable is sent as a table-valued parameter, so the stored procedure must declare
        ' @tblCustomers with a table type whose columns match Dt.
        cmd.Parameters.AddWithValue("@tblCustomers", Dt)
        Try
            cmd.ExecuteNonQuery()
        Finally
            mCon.Close()
        End Try
    End Function
End Class

Public Class HotKeyManager
    ''' <summary>
    ''' Created on the first call to Instance and shared afterwards. Because the constructor is
    ''' private, Instance is the only way to get one.
    ''' </summary>
    Private Shared _instance As HotKeyManager

    Private Sub New()

    End Sub

    Public Shared Function Instance() As HotKeyManager

        If _instance Is Nothing Then
            _instance = New HotKeyManager()
        End If

        Return _instance

    End Function

    Public Sub RegisterHotKey()

        ' Each call adds another filter to the application's message loop, so the filter sees keys
        ' pressed in any form that loop runs.
        Application.AddMessageFilter(New MessageFilter())


    End Sub


    ''' <summary>
    ''' Shared so that the nested filter class can read and set it.
    ''' </summary>
    Private Shared hotkeyPressed As Boolean = False

    Private Class MessageFilter
        Implements IMessageFilter


        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage

            ' &H100 is the Win32 WM_KEYDOWN message. WParam then holds the virtual-key code, which
            ' maps directly onto Keys.
            If m.Msg = &H100 Then
                Dim key As Keys = CType(m.WParam.ToInt32(), Keys)

                If key = Keys.F5 AndAlso Not hotkeyPressed Then
                    hotkeyPressed = True
                    Dim f As New frmCalculaitor
                    f.Show()
                    hotkeyPressed = False
                    ' Returning True consumes the key press, so the focused control never receives
                    ' F5. Each press opens a new form instance.
                    Return True
                End If
            End If
            Return False
        End Function

    End Class

End Class
Public Class SqlHelper
    Private Cn As System.Data.SqlClient.SqlConnection
    Private mConnectionString As String
#Region "<-Ctor().>"

    ''' <summary>
    '''  کنستراکتور ایجاد شئ جدید و ورودی آن متن یا رشته اتصالی می باشد
    ''' </summary>
    ''' <param name="connectionString">متن اتصال به نام سرور یا ای پی و یوزر اینیشال کتولگ و پسورد که در فایل کانفیگ تعریف می شود </param>
    Public Sub New(ByVal connectionString As String)
        ' Cn is created only here and stays closed until IsConnection is read.
        Cn = New System.Data.SqlClient.SqlConnection(connectionString)
        Me.mConnectionString = connectionString
    End Sub
#End Region
    Public Function TryToConnect() As Boolean

        ' Uses its own connection, so the state of Cn isn't changed by the test.
        Dim Cnn As New SqlClient.SqlConnection(mConnectionString)
        Cnn.Open()
        If Cnn.State = ConnectionState.Open Then
            Cnn.Close()
            Return True
        Else
            If IsNothing(Cnn) Then
                If Cnn.State <> ConnectionState.Closed Then
                    Try
                        Cnn.Close()
                    Catch ex As Exception

                    End Try
                    Cnn = Nothing
                End If
            End If
            Return False

        End If

    End Function

    ''' <summary>
    ''' Runs the same test on any given string without changing the stored string or Cn.
    ''' </summary>
    Public Function TryToConnect(ByVal ConnectionString As String) As Boolean

        Dim Cnn As New SqlClient.SqlConnection(ConnectionString)
        Cnn.Open()
        If Cnn.State = ConnectionState.Open Then
            Cnn.Close()
            Return True
        Else
            If IsNothing(Cnn) Then
                If Cnn.State <> ConnectionState.Closed Then
                    Try
                        Cnn.Close()
                    Catch ex As Exception

                    End Try
                    Cnn = Nothing
                End If
            End If
            Return False

        End If

    End Function

#Region "<-Properties.>"

    ''' <summary>
    '''  تایید بر قراری ارتباط , اگر برقرار بود همین تابع بدون مشکل به برنامه باز می گردد
    ''' </summary>
    Public Property IsConnection() As Boolean
        Get
            ' A closed Cn is opened first, so True means it is open now.
            If (Cn.State = System.Data.ConnectionState.Closed) Then
                Cn.Open()
            End If
            Return Cn.State = System.Data.ConnectionState.Open
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Public Property IsOpen() As Boolean
        Get
            ' Any state other than Closed, such as Connecting or Broken, counts as open.
            If Cn.State = ConnectionState.Closed Then
                Return False
            End If
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
#End Region


End Class
