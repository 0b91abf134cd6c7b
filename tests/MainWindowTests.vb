Imports DDR_Score_Manager_For_Windows.Tests.ChildProcess
Imports DDR_Score_Manager_For_Windows.Image

' The main window's jobs on a score sheet of the test's own making: the score list and its left
' panel, the filter and sort, presets, the right panel, the skill border and the rival menu.
Public Class MainWindowTests

    ' Every chart of the shipped list played but every seventh; scores from 850,000 up.
    Friend Shared Function Start() As ProgramRun
        ' Start registers the run with StartTests before the score sheet is written. The sheet
        ' built here is saved as player 12345678's file.
        Dim run As New ProgramRun()
        StartTests.Register(run)
        Dim lines As New List(Of String)
        Dim n As Integer = 0
        ' Each chart-list record starts with the ID and the song name, followed by nine levels.
        ' The sheet line keeps those first two fields and adds three numbers per chart: score,
        ' rank code and full-combo code.
        For Each fields In Records(run.File("fumen_list/Fumen_List.csv"))
            Dim line As String = fields(0) & ", " & fields(1)
            For i As Integer = 0 To 8
                ' n counts every chart slot of every song, including slots whose level is 0. So
                ' every seventh slot across the whole list is left unplayed, whatever its level.
                n += 1
                ' Mod binds tighter than +, so scores run from 850,000 to 1,000,000. For example,
                ' n = 1 gives 857,919, and n = 20 gives 850,000 + 158,380 mod 150,001 = 858,379.
                Dim score As Integer = If(fields(2 + i) = "0" OrElse n Mod 7 = 0, 0, 850000 + (n * 7919) Mod 150001)
                ' The rank code is 16 from 990,000 up, 14 from 900,000 up and 11 below that. The
                ' full-combo code cycles through 0, 3, 4, 5, 6 by n mod 5, so n = 1 gives 3 and n
                ' = 5 gives no full combo. An unplayed slot gets 0 for both.
                line &= ", " & score & ", " & If(score = 0, 0, If(score >= 990000, 16, If(score >= 900000, 14, 11))) & ", " & If(score = 0, 0, {0, 3, 4, 5, 6}(n Mod 5))
            Next
            lines.Add(line)
        Next
        ' The lines are joined with CRLF and end without a final line break, the same layout
        ' Records reads back with its ", " split.
        IO.File.WriteAllText(run.File("score/12345678.csv"), String.Join(vbCrLf, lines))
        Return run
    End Function

    ' The list as shown: each row's cells by column name.
    Private Shared Function Shown(form As Form) As List(Of Dictionary(Of String, Object))
        ' The grid is read on the window's thread, and every column is included, hidden data
        ' columns such as 譜面（データ用） as well.
        Return OnUi(form, Function() Field(Of DataGridView)(form, "DataGridView1").Rows.Cast(Of DataGridViewRow).Select(
            Function(r) r.Cells.Cast(Of DataGridViewCell).ToDictionary(Function(c) c.OwningColumn.Name, Function(c) c.Value)).ToList())
    End Function

    ' The left panel's figures, top to bottom.
    Private Shared Function Counts(form As Form) As List(Of String)
        ' Only column 1 of each dt_view row is taken, as text. The tests then pick figures out of
        ' this list by position.
        Return OnUi(form, Function() Field(Of DataTable)(form, "dt_view").Rows.Cast(Of DataRow).Select(Function(r) r(1).ToString()).ToList())
    End Function

    ' A click as a user makes it: a check box toggles, then Click comes.
    Private Shared Sub UserClick(form As Form, control As Control)
        ' Calling the protected OnClick through reflection lets a CheckBox with AutoCheck flip its
        ' Checked state and then raise Click, which is the same order a real mouse click produces.
        form.Invoke(Sub() control.GetType().GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(control, {EventArgs.Empty}))
    End Sub

    Private Shared Function Box(form As Form, name As String, index As Integer) As CheckBox
        ' Picks one box out of a CheckBox array field of the form.
        Return Field(Of CheckBox())(form, name)(index)
    End Function

    <Fact>
    Public Sub TheListShowsEveryChartWithItsScoreRankFullComboAndSkill()
        Using run = Start()
            run.Run(GetType(MainWindowTests), NameOf(ScoreList))
        End Using
    End Sub

    Public Shared Sub ScoreList()
        RunProgram(
            Sub()
                ' The first dialog of the start is dismissed with OK, before the main window is
                ' looked at.
                Answer("OK")
                Dim form = MainWindow()
                Dim rows = Shown(form)
                Dim sheet = Records("score/12345678.csv").ToDictionary(Function(l) l(0))
                Dim charts = Records("fumen_list/Fumen_List.csv")
                ' Every chart with a nonzero level gets a row, including the every-seventh slots
                ' left unplayed.
                Assert.Equal(charts.Sum(Function(c) c.Skip(2).Take(9).Count(Function(level) level <> "0")), rows.Count)
                For Each row In rows
                    ' The chart index 0–8 selects the level at field 2 + chart of the chart list.
                    ' It also selects the score triple at fields 2 + chart × 3 of the sheet.
                    Dim chart As Integer = CInt(row("譜面（データ用）"))
                    Dim level As Integer = CInt(charts.Single(Function(c) c(0) = CStr(row("ID")))(2 + chart))
                    Dim played = sheet(CStr(row("ID"))).Skip(2 + chart * 3).Take(3).Select(Function(x) CInt(x)).ToArray()
                    ' The five SP columns (bSP to CSP) get the level followed by "' ". The four DP
                    ' columns get the level followed by "''".
                    Assert.Equal(level & If(chart < 5, "' ", "''"), row("足"))
                    Assert.Equal(played(0), row("スコア"))
                    ' Assert.Same requires the cell to hold the very image object from img_rank or
                    ' img_full, indexed by the sheet's code.
                    Assert.Same(img_rank(played(1)), row("ランク"))
                    Assert.Same(img_full(played(2)), row("フルコン"))
                    ' Skill is 0 below 900,000. Otherwise it is (1 + (score − 900,000) / 50,000) ×
                    ' level, truncated to two decimals. For example, 925,000 at level 12 gives 1.5
                    ' × 12 = 18.
                    Assert.Equal(If(played(0) < 900000, 0, Int(((played(0) - 900000) / 50000 + 1) * 100 * level) / 100), row("Skill"))
                Next
                ' The first row's level is drawn in its chart's colour.
                Assert.True(OnUi(form, Function()
                                           ' DrawToBitmap renders the whole grid at the origin, so
                                           ' the rectangle GetCellDisplayRectangle returns can be
                                           ' scanned in the bitmap directly. Any single pixel of
                                           ' the chart's colour is enough to pass.
                                           Dim grid = Field(Of DataGridView)(form, "DataGridView1")
                                           Dim cell = grid.GetCellDisplayRectangle(grid.Columns("足").Index, 0, False)
                                           Dim colour = Fumen_Font_Color(CInt(grid.Rows(0).Cells("譜面").Value)).ToArgb()
                                           Using drawn As New Bitmap(grid.Width, grid.Height)
                                               grid.DrawToBitmap(drawn, New Rectangle(Point.Empty, grid.Size))
                                               Return Enumerable.Range(cell.Left, cell.Width).Any(Function(x) Enumerable.Range(cell.Top, cell.Height).Any(Function(y) drawn.GetPixel(x, y).ToArgb() = colour))
                                           End Using
                                       End Function))
                ' Thirty rows must be flagged as skill targets. Each flagged row must be at least
                ' as high as the 30th best skill, which lets ties at the border go either way.
                Dim best = rows.OrderByDescending(Function(r) CDbl(r("Skill"))).Take(30).ToList()
                Assert.Equal(30, Enumerable.Count(rows, Function(r) CBool(r("スキル対象"))))
                Assert.True(rows.Where(Function(r) CBool(r("スキル対象"))).All(Function(r) CDbl(r("Skill")) >= CDbl(best.Last()("Skill"))))

                ' Ranks AAA to E, full combos MFC to GFC, no full combo, not played, all, skill.
                Dim figures = Counts(form)
                ' Rank codes 16 down to 1 take figures 0 through 15, in that order.
                For rank As Integer = 16 To 1 Step -1
                    Assert.Equal(Enumerable.Count(rows, Function(r) CInt(r("ランク（データ用）")) = rank).ToString(), figures(16 - rank))
                Next
                ' Full-combo codes 6 down to 3 map to figures 16 through 19 by 22 − code. For
                ' example, code 6 is figure 16 and code 3 is figure 19.
                For full As Integer = 6 To 3 Step -1
                    Assert.Equal(Enumerable.Count(rows, Function(r) CInt(r("フルコン（データ用）")) = full).ToString(), figures(22 - full))
                Next
                ' Figure 20 counts played charts without a full combo, figure 21 unplayed charts,
                ' figure 22 all rows, and figure 24 the sum of the 30 best skills, compared to six
                ' decimal places.
                Assert.Equal(Enumerable.Count(rows, Function(r) CInt(r("フルコン（データ用）")) = 0 AndAlso CInt(r("ランク（データ用）")) > 0).ToString(), figures(20))
                Assert.Equal(Enumerable.Count(rows, Function(r) CInt(r("ランク（データ用）")) = 0).ToString(), figures(21))
                Assert.Equal(rows.Count.ToString(), figures(22))
                Assert.Equal(best.Sum(Function(r) CDbl(r("Skill"))), CDbl(figures(24)), 6)
                ' Closing the window ends the program's Main, and that lets RunProgram return.
                CloseWindow(form)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheListAndCountsFollowEachFilterGroupAndTheSort()
        Using run = Start()
            run.Run(GetType(MainWindowTests), NameOf(FilterAndSort))
        End Using
    End Sub

    Public Shared Sub FilterAndSort()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                ' One box of each group off: its charts leave the list and the count.
                For Each off In {("CheckBox_SPDP", 0, "SPDP", 0), ("CheckBox_Level", 0, "足（データ用）", 1), ("CheckBox_Fumen", 4, "譜面", 4),
                                 ("CheckBox_Version", 17, "バージョン", 18), ("CheckBox_ClearLank", 16, "ランク（データ用）", 16), ("CheckBox_FullCombo", 4, "フルコン（データ用）", 6)}
                    Dim before = Shown(form)
                    UserClick(form, Box(form, off.Item1, off.Item2))
                    Dim after = Shown(form)
                    ' The rows that are left must keep their order and their cells. Each pass
                    ' starts from the list the previous pass left behind, so the six filters add
                    ' up.
                    Assert.Equal(before.Where(Function(r) CInt(r(off.Item3)) <> off.Item4), after)
                    Assert.Equal(after.Count.ToString(), Counts(form)(22))
                Next
                ' Level box 0 is off, so the group's ALL box starts unchecked. Clicking it checks
                ' the first 19 level boxes. A second click empties the list, and a third brings
                ' every level back while the other groups keep their one box off.
                Dim levelAll As CheckBox = Field(Of GroupBox_EX)(form, "GroupBox_Level").CheckBox_ALL
                Assert.False(levelAll.Checked)
                UserClick(form, levelAll)
                Assert.True(Field(Of CheckBox())(form, "CheckBox_Level").Take(19).All(Function(b) b.Checked))
                UserClick(form, levelAll)
                Assert.Empty(Shown(form))
                UserClick(form, levelAll)
                Dim filtered = Shown(form)
                Assert.NotEmpty(filtered)

                ' The score range, checked by default; a value that is not a number changes nothing.
                Dim lowest = Field(Of FlowLayoutPanel_Score)(form, "FlowLayoutPanel_Score2").TextBox
                ' The text is set directly on the window's thread, and the test then expects the
                ' list to have followed it, with rows under 950,000 gone.
                form.Invoke(Sub() lowest.Text = "950000")
                Dim high = Shown(form)
                Assert.Equal(filtered.Where(Function(r) CInt(r("スコア")) >= 950000), high)
                ' Unchecking CheckBox_Score lifts the range, and checking it again brings back the
                ' 950,000 bound before the "abc" text is tried.
                UserClick(form, Field(Of CheckBox)(form, "CheckBox_Score"))
                Assert.Equal(filtered, Shown(form))
                UserClick(form, Field(Of CheckBox)(form, "CheckBox_Score"))
                form.Invoke(Sub() lowest.Text = "abc")
                Assert.Equal(high, Shown(form))

                Dim sorts = Field(Of RadioButton())(form, "RadioButton_Sort")
                ' Only the sort key is compared, because rows with equal scores or skills may come
                ' out in either order. Index 0 sorts by score descending, 1 by score ascending and
                ' 3 by skill descending.
                form.Invoke(Sub() sorts(0).Checked = True)
                Assert.Equal(high.OrderByDescending(Function(r) CInt(r("スコア"))).Select(Function(r) r("スコア")), Shown(form).Select(Function(r) r("スコア")))
                form.Invoke(Sub() sorts(1).Checked = True)
                Assert.Equal(high.OrderBy(Function(r) CInt(r("スコア"))).Select(Function(r) r("スコア")), Shown(form).Select(Function(r) r("スコア")))
                form.Invoke(Sub() sorts(3).Checked = True)
                Assert.Equal(high.OrderByDescending(Function(r) CDbl(r("Skill"))).Select(Function(r) r("Skill")), Shown(form).Select(Function(r) r("Skill")))
                ' Sort index 2 must give back the filtered list exactly, in the order it had
                ' before any sort was chosen.
                form.Invoke(Sub() sorts(2).Checked = True)
                Assert.Equal(high, Shown(form))
                CloseWindow(form)
            End Sub)
    End Sub

    <Fact>
    Public Sub PresetsSaveAndLoadAndTheLastFilterComesBackAtTheNextStart()
        Using run = Start()
            run.Run(GetType(MainWindowTests), NameOf(SaveAndLoadPreset))
            ' Mine.ini keeps the state at the moment it was saved, with SPDP box 0 off. Last.ini
            ' keeps the state when the window closed, with box 0 on and box 1 off.
            Assert.Contains("[SPDP]" & vbCrLf & "0=False", IO.File.ReadAllText(run.File("filter_setting/Mine.ini")))
            Assert.Contains("[SPDP]" & vbCrLf & "0=True" & vbCrLf & "1=False", IO.File.ReadAllText(run.File("filter_setting/Last.ini")))

            ' Changing the filename entry in settei.ini makes the next start load Last.ini instead
            ' of デフォルト.ini.
            IO.File.WriteAllText(run.File("settei.ini"), IO.File.ReadAllText(run.File("settei.ini")).Replace("filename=デフォルト.ini", "filename=Last.ini"))
            run.Run(GetType(MainWindowTests), NameOf(RestoreLastFilter))
        End Using
    End Sub

    Public Shared Sub SaveAndLoadPreset()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                Dim presets = Field(Of ComboBox)(form, "ComboBox_Preset")
                UserClick(form, Box(form, "CheckBox_SPDP", 0))
                ' Typing a name into the preset box and clicking Button_Preset saves the current
                ' filter under that name and adds the name to the list.
                form.Invoke(Sub() presets.Text = "Mine")
                form.Invoke(Sub() Field(Of Button)(form, "Button_Preset").PerformClick())
                Assert.Contains("Mine", OnUi(form, Function() presets.Items.Cast(Of String).ToList()))

                ' Turning box 0 back on and then selecting Mine has to turn it off again, which
                ' shows the preset is applied when it is chosen.
                UserClick(form, Box(form, "CheckBox_SPDP", 0))
                Assert.True(Box(form, "CheckBox_SPDP", 0).Checked)
                form.Invoke(Sub() presets.SelectedItem = "Mine")
                Assert.False(Box(form, "CheckBox_SPDP", 0).Checked)
                ' These two clicks leave the final state, box 0 on and box 1 off, that Last.ini is
                ' expected to hold.
                UserClick(form, Box(form, "CheckBox_SPDP", 0))
                UserClick(form, Box(form, "CheckBox_SPDP", 1))
                CloseWindow(form)
            End Sub)
    End Sub

    Public Shared Sub RestoreLastFilter()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                Assert.True(Box(form, "CheckBox_SPDP", 0).Checked)
                Assert.False(Box(form, "CheckBox_SPDP", 1).Checked)
                Assert.All(Shown(form), Sub(r) Assert.Equal(0, r("SPDP")))
                ' Only Mine and デフォルト are listed, sorted ordinally so the comparison does not
                ' depend on culture. Last is not among them.
                Assert.Equal({"Mine", "デフォルト"}, OnUi(form, Function() Field(Of ComboBox)(form, "ComboBox_Preset").Items.Cast(Of String).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray()))
                CloseWindow(form)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheRightPanelCollapsesAndComesBackAndTheSkillBorderShowsNineteenLevels()
        Using run = Start()
            run.Run(GetType(MainWindowTests), NameOf(PanelAndBorder))
        End Using
    End Sub

    Public Shared Sub PanelAndBorder()
        RunProgram(
            Sub()
                Answer("OK")
                Dim form = MainWindow()
                Dim button = Field(Of Button)(form, "Button_Panel_Right_Close")
                ' A collapsed panel shows ">", hides its inner panel and shrinks to 15 wide. A
                ' second click restores "<" and a width of 250.
                form.Invoke(Sub() button.PerformClick())
                Assert.Equal(">", button.Text)
                Assert.False(Field(Of FlowLayoutPanel)(form, "FlowLayoutPanel_Right").Visible)
                Assert.Equal(15, Field(Of Panel)(form, "Panel_Right").Width)
                form.Invoke(Sub() button.PerformClick())
                Assert.Equal("<", button.Text)
                Assert.Equal(250, Field(Of Panel)(form, "Panel_Right").Width)

                form.Invoke(Sub() Field(Of ToolStripMenuItem)(form, "Menu_Skill_Attack_Check").PerformClick())
                ' The border is the 30th highest skill in the list, ElementAt(29).
                Dim border As Double = Shown(form).Select(Function(r) CDbl(r("Skill"))).OrderByDescending(Function(x) x).ElementAt(29)
                Dim grid = Field(Of DataGridView)(form, "fm2_dgv")
                Dim lines = OnUi(form, Function() grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) (CInt(r.Cells(0).Value), CLng(r.Cells(1).Value))).ToList())
                Assert.Equal(Enumerable.Range(1, 19), lines.Select(Function(l) l.Item1))
                ' The score is the skill formula solved for the border at each level, truncated to
                ' tens, plus 10. For example, a border of 20 at level 10 gives (2 − 1) × 50,000 +
                ' 900,000 = 950,000, so 950,010.
                Assert.All(lines, Sub(l) Assert.Equal(CLng(Int(((border / l.Item1 - 1) * 50000 + 900000) / 10) * 10 + 10), l.Item2))
                CloseWindow(form)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheRivalMenuListsEachRivalAndEveryMissingSheetIsCopied()
        Using run = Start()
            ' Two rival codes are added below MyCode, and their names are added below MyName.
            IO.File.WriteAllText(run.File("settei.ini"), IO.File.ReadAllText(run.File("settei.ini")) _
                .Replace("MyCode=12345678", "MyCode=12345678" & vbCrLf & "Rival1=11111111" & vbCrLf & "Rival2=22222222") _
                .Replace("MyName=", "MyName=" & vbCrLf & "Rival1=ONE" & vbCrLf & "Rival2=TWO"))
            run.Run(GetType(MainWindowTests), NameOf(RivalMenu))
            ' Both rival sheets exist after the run, so the program wrote a sheet for each rival
            ' that had none.
            Assert.True(IO.File.Exists(run.File("score/11111111.csv")))
            Assert.True(IO.File.Exists(run.File("score/22222222.csv")))
        End Using
    End Sub

    Public Shared Sub RivalMenu()
        RunProgram(
            Sub()
                Answer("OK")
                ' There is one "score list not found" dialog for each rival, and each is answered
                ' with OK.
                Assert.Contains("スコアリストが見つかりません", Answer("OK"))
                Assert.Contains("スコアリストが見つかりません", Answer("OK"))
                Dim form = MainWindow()
                Dim rival = Field(Of ToolStripMenuItem)(form, "Menu_Rival")
                Assert.Contains(rival, OnUi(form, Function() Field(Of MenuStrip)(form, "MenuBar1").Items.Cast(Of ToolStripItem).ToList()))
                Dim items = OnUi(form, Function() rival.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToList())
                ' Each item reads code(name). The third item, "()", has neither, and there are ten
                ' items in all.
                Assert.Equal({"11111111(ONE)", "22222222(TWO)", "()"}, items.Take(3))
                Assert.Equal(10, items.Count)
                ' The click runs on a separate task because its handler shows a modal dialog, and
                ' Invoke does not return until that dialog is answered here.
                Dim click = Threading.Tasks.Task.Run(Sub() form.Invoke(Sub() rival.DropDownItems(1).PerformClick()))
                Assert.Contains("22222222", Answer("OK"))
                click.Wait()
                CloseWindow(form)
            End Sub)
    End Sub

End Class
