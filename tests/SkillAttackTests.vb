Imports DDR_Score_Manager_For_Windows.Tests.ChildProcess

' データ → スキルアタック更新 against the stand-in skill-ranking site, through the browser engine stand-in.
Public Class SkillAttackTests

    ''' <summary>
    ''' The menu click goes to a separate task because the password prompt opens inside the menu
    ''' handler, and Invoke waits for that handler, so the test thread must stay free to answer the
    ''' prompt.
    ''' </summary>
    <Fact>
    Public Sub ThePasswordAskedForPostsEveryPlayedChart()
        Using run = MainWindowTests.Start()
            run.Run(GetType(SkillAttackTests), NameOf(Post))

            ' The clear-kind digit in the sheet indexes this array: digits 0 to 2 all give "none",
            ' and 5 gives "perfect".
            Dim kinds = {"none", "none", "none", "good", "great", "perfect", "mar"}
            Dim sheet = Records(run.File("score/12345678.csv")).ToDictionary(Function(l) l(0))
            Dim expected As New List(Of String)
            For Each song In Records(run.File("fumen_list/Fumen_List.csv"))
                For chart As Integer = 0 To 8
                    ' Each chart has three columns after the first two, so chart 4 starts at
                    ' column 14; played(0) is the score, where "0" means not played, and played(2)
                    ' is the clear-kind digit.
                    Dim played = sheet(song(0)).Skip(2 + chart * 3).ToArray()
                    ' A chart is expected only when the chart list has a nonzero value for it and
                    ' the sheet has a nonzero score, so the posted lines follow chart-list order
                    ' and then chart order.
                    If song(2 + chart) <> "0" AndAlso played(0) <> "0" Then expected.Add(String.Join(vbTab, song(1), chart, kinds(CInt(played(2))), played(0)))
                Next
            Next
            Assert.Equal(expected, IO.File.ReadAllLines(run.File("sites/skillattack/12345678.csv")))
        End Using
    End Sub

    Public Shared Sub Post()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                ' Invoke is synchronous, so the click runs on another task and this thread stays
                ' free to answer the password prompt.
                Dim click = Threading.Tasks.Task.Run(Sub() form.Invoke(Sub() Field(Of ToolStripMenuItem)(form, "Menu_Data_Skill_Attack").PerformClick()))
                Assert.Contains("SkillAttackのパスワード", Answer("OK", "password"))
                ' Waiting here means the menu handler has returned before the completion message
                ' is answered.
                click.Wait()
                Assert.Contains("投稿が完了しました", Answer("OK"))
                CloseWindow(form)
            End Sub)
    End Sub

    <Fact>
    Public Sub AWrongPasswordStaysOnTheProfilePage()
        Using run = MainWindowTests.Start()
            IO.File.Delete(run.File("sites/skillattack/12345678.csv"))
            ' A password already in the settings means no prompt appears, which is why
            ' WrongPassword answers none.
            IO.File.WriteAllText(run.File("settei.ini"), IO.File.ReadAllText(run.File("settei.ini")).Replace("SkillAttack=", "SkillAttack=wrong"))
            run.Run(GetType(SkillAttackTests), NameOf(WrongPassword))
            ' The posted file was deleted first, so its absence shows nothing was accepted.
            Assert.False(IO.File.Exists(run.File("sites/skillattack/12345678.csv")))
        End Using
    End Sub

    Public Shared Sub WrongPassword()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                form.Invoke(Sub() Field(Of ToolStripMenuItem)(form, "Menu_Data_Skill_Attack").PerformClick())
                Dim browser = Field(Of WebBrowser)(form, "WebBrowser1")
                ' The lambda returns the browser once a paragraph holds the wrong-password text,
                ' and Nothing while there is no document or no such paragraph.
                WaitFor(Function() OnUi(form, Function() If(browser.Document?.GetElementsByTagName("p").Cast(Of HtmlElement).Any(Function(e) e.InnerText = "パスワードが違います"), browser, Nothing)))
                ' The pause gives any further navigation time to happen, so the path check would
                ' catch a page that moved on.
                Threading.Thread.Sleep(2500)
                Assert.Equal("/sa4/dancer_profile.php", OnUi(form, Function() browser.Url.AbsolutePath))
                CloseWindow(form)
            End Sub)
    End Sub

End Class
