Imports DDR_Score_Manager_For_Windows.Tests.ChildProcess

' データ → スコアデータ更新 against the stand-in play-data site, through the browser engine stand-in.
Public Class PlayDataTests

    ' The sheet before: Morning Step's bSP at 900,000 (AA, no full combo) and BSP at 800,000 with a
    ' good full combo; the rest not played. The site: every chart with a level at 950,000 (AA+,
    ' great full combo), but Morning Step's bSP not shown ("-") and BSP at 800,000 with a great.
    Private Shared Function Start() As ProgramRun
        Dim run As New ProgramRun()
        StartTests.Register(run)
        Dim sheet As New List(Of String), site As New List(Of String)
        For Each song In Records(run.File("fumen_list/Fumen_List.csv"))
            ' A chart with a level is shown on the site as 950,000 with aa_p and great. A chart
            ' with level 0 is shown as "-".
            Dim played = song.Skip(2).Take(9).Select(Function(level) If(level = "0", "-", "950000/aa_p/great")).ToArray()
            Dim scores As String = String.Join(", ", Enumerable.Repeat("0", 27))
            ' sheet is still empty only for the first song, so only that song gets the played bSP
            ' and BSP and the changed site entries.
            If sheet.Count = 0 Then
                played(0) = "-"
                played(1) = "800000/a/great"
                ' bSP is 900,000 with rank 14 and no full combo. BSP is 800,000 with rank 11 and
                ' full-combo code 3. The remaining 21 fields are zero.
                scores = "900000, 14, 0, 800000, 11, 3, " & String.Join(", ", Enumerable.Repeat("0", 21))
            End If
            sheet.Add(song(0) & ", " & song(1) & ", " & scores)
            site.Add(song(0) & ", " & song(1) & ", " & String.Join(", ", played))
        Next
        IO.File.WriteAllText(run.File("score/12345678.csv"), String.Join(vbCrLf, sheet))
        IO.Directory.CreateDirectory(run.File("sites/playdata"))
        IO.File.WriteAllLines(run.File("sites/playdata/12345678.csv"), site)
        ' The account put into settei.ini is what the Login test later finds filled into the
        ' site's login form.
        IO.File.WriteAllText(run.File("settei.ini"), IO.File.ReadAllText(run.File("settei.ini")).Replace("ID=", "ID=player1").Replace("PASS=", "PASS=secret"))
        Return run
    End Function

    <Fact>
    Public Sub SignedInTheUpdateTakesEveryBetterChartFromAllPagesAndBacksUpTheSheet()
        Using run = Start()
            ' The file holds the player code, and it exists only in this signed-in test. The Login
            ' test deletes it.
            IO.File.WriteAllText(run.File("sites/playdata/signed_in.txt"), "12345678")
            Dim before As String = IO.File.ReadAllText(run.File("score/12345678.csv"))
            run.Run(GetType(PlayDataTests), NameOf(Update))

            ' The backup folder must hold exactly one file, identical to the sheet as it was
            ' before the update.
            Assert.Equal(before, IO.File.ReadAllText(IO.Directory.GetFiles(run.File("score/backup")).Single()))
            Dim after = Records(run.File("score/12345678.csv"))
            ' bSP is unchanged because the site shows "-". BSP keeps 800,000 and rank 11, but its
            ' full combo goes from 3 to 4. The third chart takes 950,000 with 15 and 4, so aa_p
            ' maps to 15 and great maps to 4.
            Assert.Equal({"900000", "14", "0", "800000", "11", "4", "950000", "15", "4"}, after(0).Skip(2).Take(9))
            ' The last chart of the eighth song is updated too, which shows records past the first
            ' page are read.
            Assert.Equal({"950000", "15", "4"}, after(7).Skip(2 + 3 * 8).Take(3))
        End Using
    End Sub

    Public Shared Sub Update()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                form.Invoke(Sub() Field(Of ToolStripMenuItem)(form, "Menu_Data_Renew").PerformClick())
                Assert.Contains("処理が完了しました", Answer("OK"))

                Dim charts = Records("fumen_list/Fumen_List.csv").Sum(Function(l) l.Skip(2).Take(9).Count(Function(level) level <> "0"))
                Dim results = OnUi(form, Function() Field(Of DataTable)(form, "fm2_datatable").Rows.Cast(Of DataRow).ToList())
                ' Every chart with a level but the one not shown; Morning Step's BSP for its full combo.
                Assert.Equal(charts - 1, results.Count)
                Assert.Equal({"3' ", "Morning Step", "800000", "→", "800000"}, {results(0)("足"), results(0)("曲名"), results(0)("更新前スコア"), results(0)("→"), results(0)("更新後スコア")}.Select(Function(x) x.ToString()))
                ' Every other chart goes from unplayed, 0, to the site's 950,000.
                Assert.All(results.Skip(1), Sub(r) Assert.Equal({0, 950000}, {r("更新前スコア"), r("更新後スコア")}))
                Dim list = OnUi(form, Function() Field(Of DataGridView)(form, "DataGridView1").Rows.Cast(Of DataGridViewRow).Select(Function(r) CInt(r.Cells("スコア").Value)).ToList())
                ' The first two grid rows are the first song's bSP and BSP, whose scores stay the
                ' same.
                Assert.Equal({900000, 800000}, list.Take(2))
                Assert.All(list.Skip(2), Sub(score) Assert.Equal(950000, score))
                CloseWindow(form)
            End Sub)
    End Sub

    <Fact>
    Public Sub NotSignedInTheLoginPageComesWithTheAccountOfSettings()
        Using run = Start()
            IO.File.Delete(run.File("sites/playdata/signed_in.txt"))
            run.Run(GetType(PlayDataTests), NameOf(Login))
        End Using
    End Sub

    Public Shared Sub Login()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                form.Invoke(Sub() Field(Of ToolStripMenuItem)(form, "Menu_Data_Renew").PerformClick())
                Dim browser = Field(Of WebBrowser)(form, "WebBrowser1")
                ' WaitFor needs an object, so the probe returns the browser once it is on the
                ' login page with the password from settings filled in, and Nothing before that.
                WaitFor(Function() OnUi(form, Function() If(browser.Url?.ToString() = "https://p.eagate.573.jp/game/ddr/ddra20/p/login.html" AndAlso
                    browser.Document.All.GetElementsByName("nm_paswords")(0).GetAttribute("value") = "secret", browser, Nothing)))
                ' The login ID field must carry the ID written to settei.ini by Start.
                Assert.Equal("player1", OnUi(form, Function() browser.Document.All.GetElementsByName("nm_login_id")(0).GetAttribute("value")))
                CloseWindow(form)
            End Sub)
    End Sub

End Class
