Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Starts the two stand-ins from stubs/ (SQL Server on a fresh data folder, the support API with
''' customer 1001 at vip and 1002 at noghre) on the ports of this project's App.config, and points
''' the program's globals and settings at them as its Sub Main does.
''' </summary>
Public Class AppFixture
    Implements IDisposable

    Private ReadOnly servers As New List(Of Process)
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "rentetra-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        servers.Add(Start("SqlServerStandIn", "--port 14331 --data " & DataFolder))
        servers.Add(Start("SupportApiStandIn", "--port 5081 1001=vip 1002=noghre"))
        rentetra.Program.LoadConnections()
        rentetra.My.MySettings.Default("prilerix_cyvirioConnectionString") = rentetra.Program.GstrConnection
        rentetra.My.MySettings.Default("SupportApiUrl") = "http://127.0.0.1:5081/"
        rentetra.My.MySettings.Default("CodeMoshtari") = "1001"
    End Sub

    Private Shared Function Start(name As String, args As String) As Process
        Dim bin = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Dim dll = Path.Combine(bin.Parent.Parent.Parent.Parent.FullName, "stubs", name, "bin", bin.Parent.Name, "net10.0", name & ".dll")
        Dim p = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line = p.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.StartsWith("listening") Then Throw New InvalidOperationException(name & " did not start: " & line)
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In servers
            p.Kill()
            p.WaitForExit()
        Next
        Directory.Delete(DataFolder, True)
    End Sub
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class

''' <summary>
''' Answers every modal box that opens on this thread while it lives, as a user would, and keeps
''' the text each one showed.
''' </summary>
Public Class BoxAnswer
    Implements IDisposable

    Private WithEvents timer As New Timer With {.Interval = 50}
    Private ReadOnly answer As DialogResult
    Public ReadOnly Texts As New List(Of String)

    Public Sub New(answer As DialogResult)
        Me.answer = answer
        timer.Start()
    End Sub

    Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.Visible).ToList()
            ' Mono's MessageBox draws its text itself and keeps it in a field.
            Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Texts.Add(box.Text & ": " & If(field IsNot Nothing, field.GetValue(box), String.Join(" ", AllText(box))))
            box.DialogResult = answer
        Next
    End Sub

    Private Shared Function AllText(c As Control) As IEnumerable(Of String)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(child) {child.Text}.Concat(AllText(child)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

Public Module Ui
    ''' <summary>Raises a control's event as a user's click, key or focus change would, through its protected On... method.</summary>
    Public Sub Raise(control As Control, onMethod As String, e As EventArgs)
        control.GetType().GetMethod(onMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {e})
    End Sub
End Module
