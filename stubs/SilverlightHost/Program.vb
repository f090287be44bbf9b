' Stand-in for the web page that embeds the Silverlight plug-in: starts LorbeTro's App in
' SilverlightPlugin and keeps it running while it takes the commands of standard input.
' Arguments: initParams ("key=value,key=value"), the plug-in's source URI, width and height.
Imports System.Collections.Concurrent
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim initParams As String = If(args.Length > 0, args(0), "")
        Dim source As New Uri(If(args.Length > 1, args(1), "http://127.0.0.1:8080/ClientBin/LorbeTro.xap"))
        Dim width As Double = If(args.Length > 2, Double.Parse(args(2)), 1000)
        Dim height As Double = If(args.Length > 3, Double.Parse(args(3)), 600)
        Dim lines As New BlockingCollection(Of String)
        Dim reader As New Thread(Sub()
                                     Dim line As String = Console.ReadLine()
                                     While line IsNot Nothing
                                         lines.Add(line)
                                         line = Console.ReadLine()
                                     End While
                                     lines.CompleteAdding()
                                 End Sub) With {.IsBackground = True}
        Try
            Dim plugin As New SilverlightPlugin(Function() New LorbeTro.App, initParams, source, width, height, Console.Out)
            reader.Start()
            Dim command As String = Nothing
            While Not lines.IsCompleted
                If Not lines.TryTake(command) Then
                    plugin.Wait(50)
                ElseIf command.Trim() = "quit" Then
                    Exit While
                Else
                    plugin.Execute(command)
                End If
            End While
            plugin.Quit()
            Return 0
        Catch ex As PluginEndedException
            Console.WriteLine(ex.InnerException.ToString())
            Return 1
        End Try
    End Function
End Module
