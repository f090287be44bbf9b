Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The camera server stand-in on a free loopback port and App started in the plug-in stand-in
''' against it, the way the page starts it; the plug-in's clock skips idle time. Nothing is worked
''' until Run.
''' </summary>
Public Class Harness
    Implements IDisposable
    Public ReadOnly Url As String
    Public ReadOnly Server As CameraServer
    Public ReadOnly ServerLog As New StringWriter
    Public ReadOnly Output As New StringWriter
    Public ReadOnly Plugin As SilverlightPlugin
    Private ReadOnly formerCulture As CultureInfo = CultureInfo.CurrentCulture

    ''' <summary>
    ''' "{url}" in initParams stands for the server's address; culture is the browser's, until Dispose.
    ''' </summary>
    Public Sub New(Optional initParams As String = "", Optional config As String = Nothing, Optional width As Double = 1000, Optional height As Double = 600, Optional culture As String = Nothing)
        If culture IsNot Nothing Then CultureInfo.CurrentCulture = New CultureInfo(culture)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = New CameraServer(New Uri(Url).Port, If(config, ConfigText()), ServerLog)
        Server.Start()
        SilverlightPlugin.Fast = True
        Plugin = New SilverlightPlugin(Function() New App, initParams.Replace("{url}", Url), New Uri(Url & "/ClientBin/LorbeTro.xap"), width, height, Output)
    End Sub

    ''' <summary>The stand-in's config.xml, with replace(0) swapped for replace(1) and so on.</summary>
    Public Shared Function ConfigText(ParamArray replace As String()) As String
        Dim text As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "config.xml"))
        For i As Integer = 0 To replace.Length - 2 Step 2
            text = text.Replace(replace(i), replace(i + 1))
        Next
        Return text
    End Function

    ''' <summary>Works the queue until idle, then gives each command as the host does.</summary>
    Public Sub Run(ParamArray commands As String())
        Plugin.Settle()
        For Each line In commands
            Plugin.Execute(line)
        Next
    End Sub

    ''' <summary>How often part stands in text.</summary>
    Public Shared Function Count(text As String, part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    Public Function Find(name As String) As FrameworkElement
        Return Plugin.Find(name)
    End Function

    ''' <summary>The page's status text box.</summary>
    Public ReadOnly Property Status As String
        Get
            Return CType(Find("CenterTextBox:"), TextBox).Text
        End Get
    End Property

    ''' <summary>The server's request lines since the last call.</summary>
    Public Function Requests() As String
        SyncLock ServerLog
            Dim text As String = ServerLog.ToString()
            ServerLog.GetStringBuilder().Clear()
            Return text
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
        CultureInfo.CurrentCulture = formerCulture
    End Sub
End Class
