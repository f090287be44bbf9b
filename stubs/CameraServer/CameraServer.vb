' Stand-in for the camera server that LorbeTro talks to. It fronts no real cameras: it serves its
' config.xml, a blank placeholder picture for every camera, and keeps each camera's position as
' the position commands set it. Each request line is printed.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class CameraServer
    Private ReadOnly listener As New HttpListener
    Private ReadOnly config As String
    Private ReadOnly picture As Byte()
    Private ReadOnly output As TextWriter
    ''' <summary>Pan, tilt and zoom of each camera number.</summary>
    Public ReadOnly Positions As New Dictionary(Of Integer, Double())

    Public Sub New(port As Integer, config As String, output As TextWriter)
        Me.config = config
        Me.output = output
        picture = File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "current.jpg"))
        Try
            For Each camera In XDocument.Parse(config).Descendants("camera")
                Positions(camera.Element("number")) = {camera.Element("pan"), camera.Element("tilt"), camera.Element("zoom")}
            Next
        Catch ex As Xml.XmlException
            ' A malformed config is still served as it is; it has no cameras to move.
        End Try
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        While True
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                ' Stop closed the listener.
                Return
            End Try
            Dim request As String = context.Request.RawUrl
            SyncLock output
                output.WriteLine(context.Request.HttpMethod & " " & request)
            End SyncLock
            Dim status As Integer = 200
            Dim body As Byte() = Answer(request.Split("?"c)(0), status)
            context.Response.StatusCode = status
            context.Response.ContentType = If(request.Contains(".jpg"), "image/jpeg", "text/xml")
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Answer(path As String, ByRef status As Integer) As Byte()
        Dim m As Match
        If path = "/clientaccesspolicy.xml" Then
            Return Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><access-policy><cross-domain-access><policy>" &
                "<allow-from><domain uri=""*""/></allow-from><grant-to><resource path=""/"" include-subpaths=""true""/></grant-to>" &
                "</policy></cross-domain-access></access-policy>")
        ElseIf path = "/config.xml" Then
            Return Encoding.UTF8.GetBytes(config)
        ElseIf Regex.IsMatch(path, "^/current\d+\.jpg$") Then
            Return picture
        End If
        SyncLock Positions
            m = Regex.Match(path, "^/getpos(\d+)\.xml$")
            If m.Success AndAlso Positions.ContainsKey(m.Groups(1).Value) Then
                Dim p As Double() = Positions(m.Groups(1).Value)
                Return Encoding.UTF8.GetBytes(String.Format(CultureInfo.InvariantCulture, "<pan>{0}</pan><tilt>{1}</tilt><zoom>{2}</zoom>", p(0), p(1), p(2)))
            End If
            m = Regex.Match(path, "^/pos(\d+)-(-?[\d.]+),(-?[\d.]+)(?:,(-?[\d.]+)|&zoom\d+-(-?[\d.]+))?$")
            If Not m.Success Then m = Regex.Match(path, "^/zoom(\d+)-()()(-?[\d.]+)$")
            If m.Success AndAlso Positions.ContainsKey(m.Groups(1).Value) Then
                Dim p As Double() = Positions(m.Groups(1).Value)
                For i As Integer = 0 To 2
                    Dim value As String = m.Groups(i + 2).Value & If(i = 2, m.Groups(5).Value, "")
                    If value <> "" Then p(i) = Double.Parse(value, CultureInfo.InvariantCulture)
                Next
                Return Encoding.UTF8.GetBytes(String.Format(CultureInfo.InvariantCulture, "<html><body>pos-{0},{1}<br>zoom={2} </body></html>", p(0), p(1), p(2)))
            End If
        End SyncLock
        status = 404
        Return Encoding.UTF8.GetBytes("Not found")
    End Function
End Class

Module Program
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 8080)
        Dim server As New CameraServer(port, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "config.xml")), Console.Out)
        server.Start()
        Console.WriteLine("Camera server stand-in on http://127.0.0.1:" & port & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
