' Stand-in for the outside sites that the program names, which can't be had here: served on
' 127.0.0.1 from data of their own. Each site keeps its data in a folder named after it under
' the data folder:
'   updates/      the update host (https://files.example/updates/): the files it offers;
'   playdata/     the play-data site (https://p.eagate.573.jp/game/ddr/ddra20/p/, PlayData.vb);
'   skillattack/  the skill-ranking site (http://skillattack.com/sa4/, SkillRanking.vb).
' Usage: Sites.exe <port> <data folder>
Imports System.Net

Public Module Program

    Sub Main(args() As String)
        Dim server As New Server(CInt(args(0)), args(1))
        Console.WriteLine("Stand-in sites on http://127.0.0.1:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module

Public Class Server
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    Private ReadOnly dataFolder As String

    Public Sub New(port As Integer, folder As String)
        dataFolder = IO.Path.GetFullPath(folder)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As HttpListenerException
                Exit While
            End Try
            Try
                Answer(context)
            Catch ex As Exception
                context.Response.StatusCode = 500
                Console.Error.WriteLine(ex)
            End Try
            context.Response.Close()
        End While
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim path As String = context.Request.Url.AbsolutePath
        If path.StartsWith("/updates/") Then
            SendFile(context.Response, IO.Path.Combine(dataFolder, "updates", IO.Path.GetFileName(path)))
        ElseIf path.StartsWith(PlayData.Root) Then
            PlayData.Answer(context, IO.Path.Combine(dataFolder, "playdata"))
        ElseIf path.StartsWith(SkillRanking.Root) Then
            SkillRanking.Answer(context, IO.Path.Combine(dataFolder, "skillattack"))
        Else
            context.Response.StatusCode = 404
        End If
    End Sub

    Private Sub SendFile(response As HttpListenerResponse, file As String)
        If Not IO.File.Exists(file) Then
            response.StatusCode = 404
            Return
        End If
        Dim bytes As Byte() = IO.File.ReadAllBytes(file)
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ' A page with its title and body, in UTF-8.
    Friend Shared Sub SendPage(response As HttpListenerResponse, title As String, body As String)
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes("<html><head><title>" & title & "</title></head><body>" & body & "</body></html>")
        response.ContentType = "text/html; charset=utf-8"
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

End Class
