Imports System.Text.RegularExpressions

''' <summary>
''' The start of the program: the connection globals come from the configuration file, F5 opens
''' the calculator in every window, and the first argument may name the main window.
''' </summary>
Public Module Program
    Public GstrConnection As String
    Public gstrConnectionBastan1 As String
    Public gstrConnectionBastan2 As String

    ''' <summary>
    ''' The main connection string, and its two halves around the Initial Catalog value, so that
    ''' gstrConnectionBastan1 &amp; "Sanavat" &amp; gstrConnectionBastan2 reaches the Sanavat database.
    ''' </summary>
    Public Sub LoadConnections()
        Dim setting As New AppSetting
        GstrConnection = setting.GetConnectionString("rentetra.My.MySettings.prilerix_cyvirioConnectionString")
        Dim halves = Regex.Match(GstrConnection, "^(.*Initial Catalog=)[^;]*(.*)$", RegexOptions.IgnoreCase)
        gstrConnectionBastan1 = halves.Groups(1).Value
        gstrConnectionBastan2 = halves.Groups(2).Value
    End Sub

    <STAThread>
    Public Sub Main(args As String())
        LoadConnections()
        HotKeyManager.Instance.RegisterHotKey()
        Application.EnableVisualStyles()
        Dim formName = If(args.Length > 0, args(0), "Form1")
        Application.Run(CType(Activator.CreateInstance(Type.GetType("rentetra." & formName, True)), Form))
    End Sub
End Module
