' Stand-in for Microsoft SQL Server, used to run rentetra here: it speaks TDS on loopback and
' hands the SQL to SQLite, one database file per catalog.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program
    Private dataDir As String
    Private schemaFile As String
    Private ReadOnly openLock As New Object

    Sub Main(args As String())
        Dim port = 14330
        dataDir = Path.Combine(Directory.GetCurrentDirectory(), "data")
        schemaFile = Path.Combine(AppContext.BaseDirectory, "Schema.sql")
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : dataDir = Path.GetFullPath(args(i + 1))
                Case "--schema" : schemaFile = Path.GetFullPath(args(i + 1))
            End Select
        Next
        Directory.CreateDirectory(dataDir)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim session As New Session(listener.AcceptTcpClient())
            Dim thread As New Thread(AddressOf session.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

    ' Opens the catalog's database file; a new file first gets the schema script, batch by batch.
    Public Function OpenDatabase(catalog As String) As Engine
        SyncLock openLock
            Dim file = Path.Combine(dataDir, catalog & ".db")
            Dim isNew = Not IO.File.Exists(file)
            Dim engine As New Engine(file)
            If isNew AndAlso IO.File.Exists(schemaFile) Then
                For Each batch In Regex.Split(IO.File.ReadAllText(schemaFile), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim() = "" Then Continue For
                    Try
                        engine.RunBatch(batch, New Scope, New TokenWriter, &HFD)
                    Catch ex As Exception
                        Console.Error.WriteLine("schema batch failed: " & ex.Message & vbLf & batch.Trim())
                    End Try
                Next
            End If
            Return engine
        End SyncLock
    End Function
End Module
