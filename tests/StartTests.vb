Imports DDR_Score_Manager_For_Windows.Tests.ChildProcess

' The start (Form1_Load): update checks against the stand-in update host, first-run
' registration, and the settings files it writes.
Public Class StartTests

    ''' <summary>
    ''' The code is written into the settings and also names the player's score sheet.
    ''' </summary>
    Private Const Code As String = "12345678"

    ' settei.ini as the first start leaves it, and the player's sheet.
    Friend Shared Sub Register(run As ProgramRun)
        ' The empty values leave every account field blank, and the trailing empty item ends the
        ' file with a line break.
        IO.File.WriteAllText(run.File("settei.ini"), String.Join(vbCrLf, "[DDR-CODE]", "MyCode=" & Code, "[DancerName]", "MyName=", "[ACCOUNT_DATA]", "ID=", "PASS=", "SkillAttack=", "[FILTER]", "filename=デフォルト.ini", ""))
        ' The first start copies the default sheet under the code's name, which the first test
        ' checks byte for byte.
        IO.File.Copy(run.File("score/_default.csv"), run.File("score/" & Code & ".csv"))
    End Sub

    Private Shared Function Status(form As Form) As String
        Return OnUi(form, Function() Field(Of ToolStripStatusLabel)(form, "ToolStripStatusLabel1").Text)
    End Function

    Private Shared Function ListedSongs(form As Form) As List(Of String)
        ' Distinct counts each song once even when the grid shows it on several rows.
        Return OnUi(form, Function() Field(Of DataGridView)(form, "DataGridView1").Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("曲名").Value)).Distinct().ToList())
    End Function

    <Fact>
    Public Sub FirstStartAsksTheCodeAgainAfterBadEntriesThenASecondStartAsksNothing()
        Using run As New ProgramRun()
            run.Run(GetType(StartTests), NameOf(RegisterAfterBadEntries))

            Dim settings As String = IO.File.ReadAllText(run.File("settei.ini"))
            Assert.Contains("MyCode=" & Code, settings)
            Assert.Contains("filename=デフォルト.ini", settings)
            Assert.Equal(IO.File.ReadAllText(run.File("score/_default.csv")), IO.File.ReadAllText(run.File("score/" & Code & ".csv")))
            Dim defaults As String = IO.File.ReadAllText(run.File("filter_setting/デフォルト.ini"))
            Assert.Contains("[VER]" & vbCrLf & "0=1", defaults)
            Assert.Contains("17=1" & vbCrLf & "ALL=1", defaults)

            ' A saved filter is read at the next start, not overwritten, and a missing sheet is
            ' copied again, also when the start is from another working directory.
            IO.File.WriteAllText(run.File("filter_setting/デフォルト.ini"), defaults.Replace("SORT=2", "SORT=0"))
            ' The sheet is deleted so that the second start has to copy it again.
            IO.File.Delete(run.File("score/" & Code & ".csv"))
            run.Run(GetType(StartTests), NameOf(StartElsewhereWithSortByScore))
            Assert.Contains("SORT=0", IO.File.ReadAllText(run.File("filter_setting/デフォルト.ini")))
            Assert.Contains("MyCode=" & Code, IO.File.ReadAllText(run.File("settei.ini")))
            Assert.True(IO.File.Exists(run.File("score/" & Code & ".csv")))
        End Using
    End Sub

    Public Shared Sub RegisterAfterBadEntries()
        RunProgram(
            Sub()
                Answer("OK")
                ' Each Answer returns the text of the dialog it answers: a seven-digit reply to
                ' the code question brings an invalid-entry dialog, letters bring it again, eight
                ' digits end the loop, and then a missing-sheet notice follows.
                Assert.Contains("自分のDDRコード", Answer("OK", "1234567"))
                Assert.Contains("不正", Answer("OK", "abcdefgh"))
                Assert.Contains("不正", Answer("OK", Code))
                Assert.Contains("スコアリストが見つかりません", Answer("OK"))
                Dim form = MainWindow()
                ' The local and host list versions are both 1, so the status reports the list as
                ' current.
                Assert.Equal("譜面リストバージョン：1　最新版です", Status(form))
                Assert.Equal(8, ListedSongs(form).Count)
                CloseWindow(form)
            End Sub)
    End Sub

    Public Shared Sub StartElsewhereWithSortByScore()
        ' The working directory changes before the program starts, so its files must be found from
        ' its own location and not from the current directory.
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        RunProgram(
            Sub()
                Answer("OK")
                Assert.Contains("スコアリストが見つかりません", Answer("OK"))
                Dim form = MainWindow()
                ' SORT=0 in the saved filter selects the first sort button.
                Assert.True(OnUi(form, Function() Field(Of RadioButton())(form, "RadioButton_Sort")(0).Checked))
                CloseWindow(form)
            End Sub)
    End Sub

    <Fact>
    Public Sub CancelAtTheCodeQuestionEndsTheProgram()
        Using run As New ProgramRun()
            run.Run(GetType(StartTests), NameOf(CancelRegistration))
            ' The settings file is already written with an empty code when the question is
            ' cancelled.
            Assert.Contains("MyCode=" & vbCrLf, IO.File.ReadAllText(run.File("settei.ini")))
        End Using
    End Sub

    Public Shared Sub CancelRegistration()
        RunProgram(
            Sub()
                Answer("OK")
                Answer("Cancel")
                Assert.Contains("DDRコードが登録されていない", Answer("OK"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ANewerChartListIsDownloaded()
        Using run As New ProgramRun()
            Register(run)
            ' The added row has an id not in the shipped list, nine chart values and a final
            ' number, so after the download "New Arrival" appears in the grid.
            Dim hostList As String = IO.File.ReadAllText(run.File("sites/updates/Fumen_List.csv")) & "N0tInTheSh1ppedL1stXXXXXXXXXXXXX, New Arrival, 1, 2, 3, 4, 5, 2, 3, 4, 5, 18" & vbCrLf
            IO.File.WriteAllText(run.File("sites/updates/Fumen_List.csv"), hostList)
            ' Host version 2 is above the local 1, which makes the start download the list.
            IO.File.WriteAllText(run.File("sites/updates/list_ver_check.txt"), "2")

            run.Run(GetType(StartTests), NameOf(StartWithNewList))

            ' The downloaded list replaces the local one unchanged, and its version is saved next
            ' to it.
            Assert.Equal(hostList, IO.File.ReadAllText(run.File("fumen_list/Fumen_List.csv")))
            Assert.Equal("2", IO.File.ReadAllText(run.File("fumen_list/list_ver_now.txt")))
        End Using
    End Sub

    Public Shared Sub StartWithNewList()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                Assert.Equal("譜面リストバージョン：2　最新版に更新しました", Status(form))
                Assert.Contains("New Arrival", ListedSongs(form))
                CloseWindow(form)
            End Sub)
    End Sub

    <Fact>
    Public Sub ANewerAppVersionIsOfferedAndYesRunsTheUpdater()
        Using run As New ProgramRun()
            Register(run)
            IO.File.WriteAllText(run.File("sites/updates/app_ver_new.txt"), "2.0")

            ' The first start declines the offer and the second accepts it, so both answers go
            ' through the same version check.
            run.Run(GetType(StartTests), NameOf(DeclineUpdate))
            run.Run(GetType(StartTests), NameOf(AcceptUpdate))

            ' The updater runs on after the program ends, so the version file is polled for up to
            ' 20 seconds before the check.
            Dim until As Date = Now.AddSeconds(20)
            While IO.File.ReadAllText(run.File("update/app_ver_now.txt")).Trim() <> "2.0" AndAlso Now < until
                Threading.Thread.Sleep(200)
            End While
            Assert.Equal("2.0", IO.File.ReadAllText(run.File("update/app_ver_now.txt")).Trim())
            ' The versions are now equal: the next start asks nothing.
            run.Run(GetType(StartTests), NameOf(StartAsUsual))
        End Using
    End Sub

    Public Shared Sub DeclineUpdate()
        RunProgram(
            Sub()
                Answer("OK")
                ' Saying No dismisses the offer, and the start goes on to the main window.
                Assert.Contains("最新バージョン（2.0）", Answer("No"))
                CloseWindow(MainWindow())
            End Sub)
    End Sub

    Public Shared Sub AcceptUpdate()
        RunProgram(
            Sub()
                Answer("OK")
                ' After Yes no main window is awaited, because accepting hands over to the
                ' updater.
                Answer("Yes")
            End Sub)
    End Sub

    Public Shared Sub StartAsUsual()
        RunProgram(
            Sub()
                ' With equal versions only the first dialog comes before the main window.
                Answer("OK")
                CloseWindow(MainWindow())
            End Sub)
    End Sub

End Class
