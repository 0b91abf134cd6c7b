Imports System.Net

' The play-data site (https://p.eagate.573.jp/game/ddr/ddra20/p/...), a game's server with its
' sign-in service. Its pages are computed from its data in playdata/:
'   signed_in.txt  the player code signed in (missing or empty: nobody is);
'   <code>.csv     a player's play data, a line a song: ID, name, then the nine charts bSP BSP DSP
'                  ESP CSP BDP DDP EDP CDP, each "-" if not played, or score/rank/full combo as the
'                  site's images name them (987650/aa_p/perfect).
Module PlayData

    Public Const Root As String = "/game/ddr/ddra20/p/"
    Private Const SongsAPage As Integer = 3
    Private Const Title As String = "DanceDanceRevolution A20 PLUS"

    Sub Answer(context As HttpListenerContext, folder As String)
        Dim request = context.Request
        Dim signedIn As String = If(IO.File.Exists(IO.Path.Combine(folder, "signed_in.txt")), IO.File.ReadAllText(IO.Path.Combine(folder, "signed_in.txt")).Trim(), "")
        Dim page As String = request.Url.AbsolutePath.Substring(Root.Length)
        If page = "login.html" Then
            Server.SendPage(context.Response, "e-amusement", "<form method=""post"" action=""login.html""><input type=""text"" name=""nm_login_id""><input type=""password"" name=""nm_paswords""><input type=""submit"" value=""ログイン""></form>")
        ElseIf page = "error/index.html" Then
            Server.SendPage(context.Response, "e-amusement", "ログインしてください")
        ElseIf signedIn = "" Then
            context.Response.Redirect(New Uri(request.Url, Root & "error/index.html?err=3").ToString())
        ElseIf page = "playdata/music_data_single.html" OrElse page = "playdata/index.html" Then
            Server.SendPage(context.Response, Title, WebUtility.HtmlEncode(signedIn))
        ElseIf page = "rival/rival_musicdata_single.html" OrElse page = "rival/rival_musicdata_double.html" Then
            Server.SendPage(context.Response, Title, Scores(folder, request.QueryString("rival_id"), CInt(request.QueryString("offset")), page.Contains("single")))
        Else
            context.Response.StatusCode = 404
        End If
    End Sub

    ' One page of a player's scores: the paging box holds a div a page and one more; the table a
    ' header row, then a row a song: its image (named by its ID) and name, then a cell a chart.
    Private Function Scores(folder As String, code As String, offset As Integer, isSingle As Boolean) As String
        Dim file As String = IO.Path.Combine(folder, code & ".csv")
        Dim songs As String() = If(IO.File.Exists(file), IO.File.ReadAllLines(file).Where(Function(l) l <> "").ToArray(), {})
        Dim pages As Integer = Math.Max(1, CInt(Math.Ceiling(songs.Length / SongsAPage)))
        Dim html As New Text.StringBuilder("<div id=""paging_box"">")
        For i As Integer = 1 To pages
            html.Append("<div>" & i & "</div>")
        Next
        html.Append("<div>次へ</div></div><table id=""data_tbl""><tr><th>曲名</th>" & String.Concat(Enumerable.Repeat("<th>譜面</th>", If(isSingle, 5, 4))) & "</tr>")
        For Each song As String In songs.Skip(offset * SongsAPage).Take(SongsAPage)
            Dim fields As String() = song.Split({", "}, StringSplitOptions.None)
            html.Append("<tr><td><img src=""" & Root & "images/binary_jk.html?img=" & fields(0) & """><a>" & WebUtility.HtmlEncode(fields(1)) & "</a></td>")
            For Each chart As String In fields.Skip(If(isSingle, 2, 7)).Take(If(isSingle, 5, 4))
                Dim played As String() = If(chart = "-", {"-", "none", "none"}, chart.Split("/"c))
                html.Append("<td><div><img src=""" & Root & "images/play_data/rank_s_" & played(1) & ".png""><img src=""" & Root & "images/play_data/full_" & played(2) & ".png""></div><div>" & played(0) & "</div></td>")
            Next
            html.Append("</tr>")
        Next
        Return html.Append("</table>").ToString()
    End Function

End Module
