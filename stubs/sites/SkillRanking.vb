' Answers the skill-ranking pages from files in the given folder: each request's body is first
' decoded as a URL-encoded form, then the page name after Root picks the reply. Extracted rows
' live only in memory, keyed by the dancer cookie, so the Extract post must come before Submit
' within one run of the server.
Imports System.Net
Imports System.Text.RegularExpressions

' The skill-ranking site (http://skillattack.com/sa4/...). Its pages are computed from its data in
' skillattack/ and from what is posted:
'   dancers.csv  a line a dancer: code, password;
'   <code>.csv   what the dancer has posted, a line a chart: name, chart (0 to 8), full-combo kind
'                and score, separated by tabs.
' Signing in on the profile page keeps the dancer in a cookie; Extract reads the rows the program
' wrote and keeps them until Submit stores them as the dancer's scores.
Module SkillRanking

    Public Const Root As String = "/sa4/"
    Private ReadOnly extracted As New Dictionary(Of String, List(Of String))
    Private ReadOnly Row As New Regex("<tr class=""data"">.*?<a href=""index=a"">(.*?)</a></td><td ><a href=""diff=(\d)"" class=""music_info cboxelement"">rank_s\.pngfull_(\w+)\.png<div class=""data_score"" style=""displaynone;"">(\d+)</div></td></tr>")

    Sub Answer(context As HttpListenerContext, folder As String)
        Dim request = context.Request
        Dim form As New Dictionary(Of String, String)
        Using reader As New IO.StreamReader(request.InputStream, Text.Encoding.UTF8)
            For Each field As String In reader.ReadToEnd().Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                form(WebUtility.UrlDecode(field.Split("="c)(0))) = WebUtility.UrlDecode(field.Substring(field.IndexOf("="c) + 1))
            Next
        End Using
        Dim dancer As String = request.Cookies("dancer")?.Value
        Select Case request.Url.AbsolutePath.Substring(Root.Length)
            Case "dancer_profile.php"
                Dim code As String = request.QueryString("ddrcode")
                Server.SendPage(context.Response, "SKILL ATTACK " & code, If(request.QueryString("error") Is Nothing, "", "<p>パスワードが違います</p>") &
                    "<form method=""post"" action=""dancer_login.php""><input type=""hidden"" name=""ddrcode"" value=""" & WebUtility.HtmlEncode(code) & """><input type=""hidden"" name=""mode"" value=""login""><input type=""password"" name=""password""><input type=""submit"" value=""Login""></form>")
            Case "dancer_login.php"
                Dim known = IO.File.ReadAllLines(IO.Path.Combine(folder, "dancers.csv")).Select(Function(l) l.Split({", "}, StringSplitOptions.None))
                If known.Any(Function(d) d(0) = form("ddrcode") AndAlso d(1) = form("password")) Then
                    context.Response.Cookies.Add(New Cookie("dancer", form("ddrcode"), "/"))
                    context.Response.Redirect(New Uri(request.Url, Root & "dancer_input.php").ToString())
                Else
                    context.Response.Redirect(New Uri(request.Url, Root & "dancer_profile.php?ddrcode=" & form("ddrcode") & "&error=password").ToString())
                End If
            Case "dancer_input.php"
                If dancer Is Nothing Then
                    context.Response.StatusCode = 403
                ElseIf Not form.ContainsKey("mode") Then
                    Server.SendPage(context.Response, "SKILL ATTACK " & dancer, "<form method=""post"" action=""dancer_input.php""><textarea name=""data""></textarea><input type=""submit"" name=""mode"" value=""Extract""></form>")
                ElseIf form("mode") = "Extract" Then
                    extracted(dancer) = Row.Matches(form("data")).Cast(Of Match).Select(Function(m) String.Join(vbTab, WebUtility.HtmlDecode(m.Groups(1).Value), m.Groups(2).Value, m.Groups(3).Value, m.Groups(4).Value)).ToList()
                    Server.SendPage(context.Response, "SKILL ATTACK " & dancer, "<table>" & String.Concat(extracted(dancer).Select(Function(r) "<tr><td>" & WebUtility.HtmlEncode(r).Replace(vbTab, "</td><td>") & "</td></tr>")) &
                        "</table><form method=""post"" action=""dancer_input.php""><input type=""submit"" name=""mode"" value=""Submit""></form>")
                Else
                    IO.File.WriteAllLines(IO.Path.Combine(folder, dancer & ".csv"), extracted(dancer))
                    Server.SendPage(context.Response, "SKILL ATTACK " & dancer, extracted(dancer).Count & "件のデータを登録しました")
                End If
            Case Else
                context.Response.StatusCode = 404
        End Select
    End Sub

End Module
