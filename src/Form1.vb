Imports System.Text.RegularExpressions
Imports System.Text

''' <summary>
''' Main window. It joins the downloaded song list (DataTable_Fumen_List) with the user's saved
''' scores (DataTable_Score_Base_List(0)) through a DataSet relation. It then flattens them into
''' DataTable_Score_List, with one row per playable chart, and shows that table in DataGridView1
''' under a filter built from the right-hand panel. The left grid summarises the filtered rows by
''' rank and combo. Two browser-driven flows share WebBrowser1, the fm2 window and its status label:
''' Score_Update scrapes paged score tables into the base list and saves it as CSV, while
''' Skill_Attack_Renew posts scores to an external form through two polling timers.
''' </summary>
Public Class Form1
    Dim ScoreDataTable As DataTable

    ''' <summary>
    ''' Set True only once Form1_Load decides not to launch the updater, so Form1_Closing writes
    ''' Last.ini only for a session that actually loaded. The updater path leaves it False before
    ''' closing.
    ''' </summary>
    Dim flg_update As Boolean = False

    Dim MenuBar1 As MenuStrip
    Dim Menu_New As ToolStripMenuItem
    Dim WithEvents Menu_New_Window As ToolStripMenuItem
    Dim Menu_Data As ToolStripMenuItem
    Dim Menu_Data_Skill_Attack As ToolStripMenuItem
    Dim WithEvents Menu_Data_Renew As ToolStripMenuItem
    Dim Menu_Skill_Attack_Check As ToolStripMenuItem
    Dim Menu_Rival As ToolStripMenuItem
    ''' <summary>
    ''' Slots 1 to 10 hold one menu item per rival code, DDR_CODE(1) to DDR_CODE(10). Slot 0 stays
    ''' empty because index 0 of DDR_CODE is the user's own code.
    ''' </summary>
    Dim Menu_Rival_Item(10) As ToolStripMenuItem
    Dim fm1 As Form1

    Dim Panel_Left As Panel
    Dim TextBox_Left As TextBox

    Dim Panel_Right As Panel
    Dim FlowLayoutPanel_Right As FlowLayoutPanel
    Dim WithEvents Button_Panel_Right_Close As Button
    Dim Panel_Visible As Boolean = True
    Dim GroupBox_SPDP As GroupBox_EX
    ''' <summary>
    ''' Index 0 is SP and 1 is DP, matching the 0/1 values make_score_list writes to the SPDP
    ''' column, which Set_Filter excludes with "SPDP &lt;&gt; i".
    ''' </summary>
    Dim CheckBox_SPDP(2) As CheckBox_EX
    Dim GroupBox_Level As GroupBox_EX
    ''' <summary>
    ''' Box i stands for level i + 1, so indices 0 to 18 cover levels 1 to 19 in the 足（データ用） column.
    ''' </summary>
    Dim CheckBox_Level(19) As CheckBox_EX
    Dim GroupBox_Fumen As GroupBox_EX
    ''' <summary>
    ''' Indices 0 to 4 compare directly with the 譜面 column. SP rows carry 0 to 4 there and DP rows
    ''' only 1 to 4, so unchecking box 0 removes SP rows alone.
    ''' </summary>
    Dim CheckBox_Fumen(5) As CheckBox_EX

    Dim GroupBox_Version As GroupBox_EX
    ''' <summary>
    ''' Box i excludes バージョン value i + 1, so the 18 used boxes cover values 1 to 18.
    ''' </summary>
    Dim CheckBox_Version(17) As CheckBox_EX
    Dim GroupBox_ClearLank As GroupBox_EX
    ''' <summary>
    ''' The index equals the rank code GetRank returns, from 0 for the no-play image up to 16 for
    ''' the top one; str_rank uses the same order.
    ''' </summary>
    Dim CheckBox_ClearLank(17) As CheckBox_EX
    Dim GroupBox_FullCombo As GroupBox_EX
    ''' <summary>
    ''' Only indices 0 to 4 are used. Set_Filter maps index 0 to combo code 0 and any other index i
    ''' to code i + 2, because GetFull never yields 1 or 2; index 4 (MFC) therefore filters code 6.
    ''' </summary>
    Dim CheckBox_FullCombo(5) As CheckBox_EX

    Dim Groupbox_Score As GroupBox_EX
    Dim CheckBox_Score As CheckBox_EX
    Dim FlowLayoutPanel_Score1 As FlowLayoutPanel_Score
    Dim FlowLayoutPanel_Score2 As FlowLayoutPanel_Score

    Dim Groupbox_Sort As GroupBox_EX
    Dim RadioButton_Sort(4) As RadioButton

    Dim ComboBox_Preset As ComboBox
    Dim Button_Preset As Button

    Dim ToolStripStatusLabel1 As ToolStripStatusLabel
    Dim WithEvents WebBrowser1 As WebBrowser


    ''' <summary>
    ''' Filled from the settings table or an input prompt in Skill_Attack_Renew; Timer1_Tick types
    ''' it into the profile page's third input field.
    ''' </summary>
    Dim SkillAttack_Pass As String
    ''' <summary>
    ''' Sum of the 30 largest Skill values from Skill_Attack. Set_Filter shows it as the last
    ''' summary row regardless of the current filter.
    ''' </summary>
    Dim SkillPoint As Double

    Dim WithEvents Timer1 As Timer
    Dim WithEvents Timer2 As Timer

    ''' <summary>
    ''' Flat list with one row per chart whose level is above zero, rebuilt by make_score_list. It
    ''' is DataGridView1's data source, and every summary count in Set_Filter is taken from it.
    ''' </summary>
    Dim DataTable_Score_List As DataTable

    Dim WithEvents DataGridView1 As DataGridView

    Dim imgstr_no_full As Bitmap
    Dim imgstr_ALL As Bitmap
    Dim imgstr_MAX As Bitmap
    Dim imgstr_MIN As Bitmap
    Dim imgstr_AVG As Bitmap
    Dim imgstr_Skill As Bitmap

    Dim DataGridView2 As DataGridView

    ''' <summary>
    ''' Key/value table read through the INI_* helpers. Set_Filter_Control copies it into the
    ''' controls and Save_Filter copies the controls back; it reaches disk only through Save_Preset
    ''' or Form1_Closing.
    ''' </summary>
    Dim DT_Filter As DataTable
    ''' <summary>
    ''' While True, Set_Filter skips Save_Filter, so restoring controls one by one from DT_Filter
    ''' during start-up does not write half-restored state back over it.
    ''' </summary>
    Public flg_isLoading As Boolean
    Dim DT_Setting As DataTable

    ''' <summary>
    ''' Slot 0 holds the user's scores and is the only one the scraper updates; slots 1 to 10 are
    ''' loaded in Form1_Load for rival codes that are not empty.
    ''' </summary>
    Dim DataTable_Score_Base_List(11) As DataTable
    Dim DataTable_Fumen_List As DataTable

    Dim ds As DataSet

    ''' <summary>
    ''' Re-entry guard for Set_Filter. Checkbox changes made while it is False reach Set_Filter and
    ''' return at once, which Load_Preset and all_check_check rely on.
    ''' </summary>
    Public flg_filter As Boolean
    Dim objBind As BindingSource
    ''' <summary>
    ''' Backing table of the left summary grid, with a Bitmap label column and a value column;
    ''' Set_Filter clears and refills it on every run.
    ''' </summary>
    Dim dt_view As DataTable
    ''' <summary>
    ''' Seventeen labels in rank-code order, from index 0 for no play through index 16 for AAA — the
    ''' same order GetRank and CheckBox_ClearLank use.
    ''' </summary>
    Dim str_rank As String() = {
        "N/P：",
        "E  ：",
        "D  ：",
        "D+ ：",
        "C- ：",
        "C  ：",
        "C+ ：",
        "B- ：",
        "B  ：",
        "B+ ：",
        "A- ：",
        "A  ：",
        "A+ ：",
        "AA-：",
        "AA ：",
        "AA+：",
        "AAA："}

    Dim fm2 As Form2
    Dim WithEvents fm2_dgv As DataGridView
    Dim fm2_datatable As DataTable
    Dim fm2_ToolStripStatusLabel As ToolStripStatusLabel
    Dim fm2_StatusStrip As StatusStrip = New StatusStrip()

    ''' <summary>
    ''' Routes WebBrowser1_DocumentCompleted. While it is False each loaded page goes to LoginCheck;
    ''' once LoginCheck sets it True, pages are parsed as score tables. Both browser flows reset it
    ''' before navigating.
    ''' </summary>
    Dim LoginSuccess As Boolean
    ''' <summary>
    ''' When True, LoginCheck detours through the play-data index page before setting LoginSuccess
    ''' and opening the first score page.
    ''' </summary>
    Dim myID_Get As Boolean
    ''' <summary>
    ''' Code whose score pages are scraped. It is appended to every page URL, stripped back out when
    ''' the offset is parsed, and names the CSV that Save_Score_Base_List writes.
    ''' </summary>
    Dim Target_ID As String
    ''' <summary>
    ''' Taken from each score page URL. Get_Score_Data uses it to pick the SP or DP column list, and
    ''' the status text shows SP or DP from it.
    ''' </summary>
    Dim Is_Single As Boolean
    ''' <summary>
    ''' Highest page offset, read only on the page with offset 0, so the number of pages is
    ''' Page_Count + 1. The single and double runs each re-read it.
    ''' </summary>
    Dim Page_Count As Integer
    Dim tytlecheck As String


    ''' <summary>
    ''' Filled for indices 0 to 18 by Skill_Attack. Entry i is the score a level-(i + 1) chart needs
    ''' to pass the 30th skill value, and show_skill_border lists these entries.
    ''' </summary>
    Dim border_score(19) As Long

#Region "定数定義"

    ''' <summary>
    ''' GetRank compares an image's whole OuterHtml with these strings. A tag that differs in any
    ''' character, such as attribute order, quoting or spacing, matches none of them and falls
    ''' through to 0.
    ''' </summary>
    Const rank_aaa As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_aaa.png"">"
    Const rank_aap As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_aa_p.png"">"
    Const rank_aa As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_aa.png"">"
    Const rank_aam As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_aa_m.png"">"
    Const rank_ap As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_a_p.png"">"
    Const rank_a As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_a.png"">"
    Const rank_am As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_a_m.png"">"
    Const rank_bp As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_b_p.png"">"
    Const rank_b As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_b.png"">"
    Const rank_bm As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_b_m.png"">"
    Const rank_cp As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_c_p.png"">"
    Const rank_c As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_c.png"">"
    Const rank_cm As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_c_m.png"">"
    Const rank_dp As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_d_p.png"">"
    Const rank_d As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_d.png"">"
    Const rank_e As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_e.png"">"
    Const rank_n As String = "<img src=""/game/ddr/ddra20/p/images/play_data/rank_s_none.png"">"

    ''' <summary>
    ''' GetFull maps these to 6, 5, 4, 3 and 0. No tag maps to 1 or 2, which is why the combo filter
    ''' and the summary skip those codes.
    ''' </summary>
    Const combo_mar As String = "<img src=""/game/ddr/ddra20/p/images/play_data/full_mar.png"">"
    Const combo_per As String = "<img src=""/game/ddr/ddra20/p/images/play_data/full_perfect.png"">"
    Const combo_gre As String = "<img src=""/game/ddr/ddra20/p/images/play_data/full_great.png"">"
    Const combo_goo As String = "<img src=""/game/ddr/ddra20/p/images/play_data/full_good.png"">"
    Const combo_non As String = "<img src=""/game/ddr/ddra20/p/images/play_data/full_none.png"">"
#End Region

    ''' <summary>
    ''' Builds the Data menu with its three actions and the empty Rival menu. Form1_Load fills
    ''' Menu_Rival afterwards, so this has to run before that loop.
    ''' </summary>
    Private Sub Set_GUI_Top()
        MenuBar1 = New MenuStrip
        Me.Controls.Add(MenuBar1)

        Menu_Data = New ToolStripMenuItem
        Menu_Data.Text = "データ"

        Menu_Data_Renew = New ToolStripMenuItem
        Menu_Data_Renew.Text = "スコアデータ更新"

        MenuBar1.Items.Add(Menu_Data)
        Menu_Data.DropDownItems.Add(Menu_Data_Renew)
        AddHandler Menu_Data_Renew.Click, AddressOf Score_Update

        Menu_Data_Skill_Attack = New ToolStripMenuItem
        Menu_Data_Skill_Attack.Text = "スキルアタック更新"
        Menu_Data.DropDownItems.Add(Menu_Data_Skill_Attack)
        AddHandler Menu_Data_Skill_Attack.Click, AddressOf Skill_Attack_Renew

        Menu_Skill_Attack_Check = New ToolStripMenuItem
        Menu_Skill_Attack_Check.Text = "スキアタ更新ライン確認"
        Menu_Data.DropDownItems.Add(Menu_Skill_Attack_Check)
        AddHandler Menu_Skill_Attack_Check.Click, AddressOf show_skill_border

        Menu_Rival = New ToolStripMenuItem
        Menu_Rival.Text = "ライバル"
        MenuBar1.Items.Add(Menu_Rival)

    End Sub

    ''' <summary>
    ''' Starts the posting flow. It gets the password, replaces fm2 with a window holding a visible
    ''' WebBrowser1 and a status strip, opens the profile page for DDR_CODE(0) and starts Timer1.
    ''' From there Timer1_Tick logs in and waits for the input page, Skill_Attack_Renew2 fills the
    ''' form and extracts, and Timer2_Tick submits.
    ''' </summary>
    Private Sub Skill_Attack_Renew()
        '新しいフォームを作る
        '新しく作ったフォームのコントロールにwebbrower1が最大化で表示される

        SkillAttack_Pass = INI_DATA_READ(DT_Setting, "ACCOUNT_DATA", "SkillAttack", "")
        ' A saved password skips the prompt; a cancelled prompt returns an empty string and the
        ' flow goes on with it.
        If SkillAttack_Pass = "" Then
            SkillAttack_Pass = InputBox("SkillAttackのパスワードを入力してください")
        End If


        If Not IsNothing(fm2) Then fm2.Close() '更新内容表示フォームの初期化
        ' Pages of the new browser first pass through LoginCheck, which acts only on the game-site
        ' URLs it compares against, so this flow is driven by the timers instead.
        LoginSuccess = False

        fm2 = New Form2   '更新内容表示フォームの初期化

        ' WebBrowser1 is declared WithEvents, so assigning a new instance moves the
        ' DocumentCompleted handler onto it.
        WebBrowser1 = New WebBrowser
        With WebBrowser1
            .Dock = DockStyle.Fill
            .Visible = True
        End With

        fm2.Text = "スキルアタック更新"
        fm2.Controls.Add(WebBrowser1)
        fm2.Width = 657
        fm2_ToolStripStatusLabel = New ToolStripStatusLabel
        fm2_StatusStrip = New StatusStrip()
        fm2_StatusStrip.Items.Add(fm2_ToolStripStatusLabel)
        fm2.Controls.Add(fm2_StatusStrip)
        fm2_StatusStrip.Dock = DockStyle.Bottom

        fm2.Show()
        WebBrowser1.Visible = True

        WebBrowser1.Navigate("http://skillattack.com/sa4/dancer_profile.php?ddrcode=" & DDR_CODE(0))
        ' A one-second poll is used instead of an event because the page may load several times
        ' before the fields exist; each tick re-reads the URL.
        Timer1 = New Timer
        Timer1.Interval = 1000
        Timer1.Start()

    End Sub

    ''' <summary>
    ''' Two states are selected by the current URL. On the profile page, once four inputs exist, it
    ''' writes the password into input 2 and clicks input 3, repeating each tick until the page
    ''' changes. On the input page it stops the timer and hands over to Skill_Attack_Renew2. The
    ''' outer Try discards any error, for instance while no document is loaded yet, and the next
    ''' tick tries again.
    ''' </summary>
    Private Sub Timer1_Tick() Handles Timer1.Tick

        Try

            Dim url As String = WebBrowser1.Url.ToString
            If url = "http://skillattack.com/sa4/dancer_profile.php?ddrcode=" & DDR_CODE(0) Then
                Try
                    If WebBrowser1.Document.GetElementsByTagName("input").Count >= 4 Then
                        WebBrowser1.Document.GetElementsByTagName("input")(2).SetAttribute("value", SkillAttack_Pass)
                        WebBrowser1.Document.GetElementsByTagName("input")(3).RaiseEvent("OnClick")
                    End If

                Catch ex As Exception

                End Try

            ElseIf url = "http://skillattack.com/sa4/dancer_input.php" Then

                Try
                    ' Writing to textarea 0 doubles as a readiness probe. If the page has no
                    ' textarea yet, the indexer throws before Timer1.Stop, so polling continues;
                    ' Skill_Attack_Renew2 later overwrites this value.
                    WebBrowser1.Document.GetElementsByTagName("textarea")(0).SetAttribute("value", "カバディ")
                    Timer1.Stop()
                    Skill_Attack_Renew2()
                Catch ex As Exception
                    ' The timer is already stopped only when the probe succeeded, so a message
                    ' appears only for errors raised after Stop, that is, from
                    ' Skill_Attack_Renew2.
                    If Not Timer1.Enabled Then MsgBox(ex.Message)
                End Try
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Turns every played row of DataTable_Score_List into one HTML table row and puts the whole
    ''' text into textarea 0. It then clicks the input whose value is Extract and starts Timer2 to
    ''' wait for the Submit button. The status label counts rows as they are prepared.
    ''' </summary>
    Private Sub Skill_Attack_Renew2()

        ' Indexed by the combo code from GetFull: codes 0 to 2 give none, 3 good, 4 great, 5
        ' perfect and 6 mar, so a code-5 row yields full_perfect in the output.
        Dim full_list() As String = {"none",
                                     "none",
                                     "none",
                                     "good",
                                     "great",
                                     "perfect",
                                     "mar"}

        ' Counts all rows, including unplayed ones that emit nothing, so the progress text ends at
        ' target_c/target_c.
        Dim target_c As Integer = DataTable_Score_List.Rows.Count
        Dim counter As Integer = 0
        fm2_ToolStripStatusLabel.Text = counter & "/" & target_c & "件のデータを準備中..."
        Dim strb As New StringBuilder

        ' Fragments are joined per row as pre + escaped name + re + chart index + conj1 + combo
        ' word + conj2 + score + suf. For example, chart index 3, combo code 6 and score 987650
        ' give ...diff=3" class="music_info cboxelement">rank_s.pngfull_mar.png<div
        ' ...>987650</div></td></tr>.
        Dim pre As String = "<tr class=""data""><td><img src=""""><a href=""index=a"">"
        Dim re As String = "</a></td><td ><a href=""diff="
        Dim conj1 As String = """ class=""music_info cboxelement"">rank_s.pngfull_"
        Dim conj2 As String = ".png<div class=""data_score"" style=""displaynone;"">"
        Dim suf As String = "</div></td></tr>"

        For Each Row As DataRow In DataTable_Score_List.Rows
            ' Only charts with a score above zero are sent; the counter below still advances for
            ' every row.
            If Row("スコア") > 0 Then
                ' The ampersand is escaped first so the entities added by later Replace calls are
                ' not escaped again; if it moved later, a title containing × would come out as
                ' &amp;times;. Two apostrophes in a row become &rsquo;. The chart index comes from
                ' 譜面（データ用）, which runs from 0 to 8.
                Dim str As String = pre &
                    Row("曲名").ToString.Replace("&", "&amp;").Replace("×", "&times;").Replace("♪", "&#9834;").Replace("†", "&dagger;").Replace("∴", "&there4;").Replace("→", "&rarr;").Replace("←", "&larr;").Replace("↓", "&darr;").Replace("↑", "&uarr;").Replace("∀", "&forall;").Replace("Δ", "&Delta;").Replace("Λ", "&Lambda;").Replace("…", "&hellip;").Replace("Ω", "&Omega;").Replace(ChrW(&H201C), "&ldquo;").Replace(ChrW(&H201D), "&rdquo;").Replace("''", "&rsquo;").Replace("""", "&quot;").Replace("²", "&sup2;").Replace("ā", "&#x101;").Replace("Æ", "&AElig;").Replace("é", "&eacute;").Replace("ñ", "&ntilde;").Replace("Ü", "&Uuml;").Replace("♥", "&HEArts;").Replace("♡", "&#9825;") & re & Row("譜面（データ用）") & conj1 & full_list(Row("フルコン（データ用）")) & conj2 & Row("スコア") & suf
                strb.Append(str)

            End If

            counter += 1
            fm2_ToolStripStatusLabel.Text = counter & "/" & target_c & "件のデータを準備中..."
            ' The loop runs on the UI thread, so the window is repainted here; otherwise the
            ' counter would not visibly change until the loop ends.
            fm2.Update()

        Next
        fm2_ToolStripStatusLabel.Text = "用意したデータを投稿します"


        WebBrowser1.Document.GetElementsByTagName("textarea")(0).SetAttribute("value", strb.ToString)
        strb.Clear()

        Dim ea As HtmlElementCollection = WebBrowser1.Document.GetElementsByTagName("input")
        ' Only the first input whose value is Extract is clicked. If none is found, Timer2 is
        ' never started and nothing is submitted.
        For Each he As HtmlElement In ea
            If he.GetAttribute("Value") = "Extract" Then
                he.RaiseEvent("OnClick")
                Timer2 = New Timer
                Timer2.Interval = 1000
                Timer2.Start()
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Polls each second for an input whose value is Submit, clicks it once and stops the timer.
    ''' Setting TopMost to True and then False raises each window without leaving it always on top;
    ''' fm2 goes second so it ends above the main window. Errors are discarded and retried on the
    ''' next tick.
    ''' </summary>
    Private Sub Timer2_Tick() Handles Timer2.Tick
        Try


            Dim el As HtmlElementCollection = WebBrowser1.Document.GetElementsByTagName("input")
            For Each he As HtmlElement In el
                If he.GetAttribute("Value") = "Submit" Then
                    he.RaiseEvent("OnClick")
                    Timer2.Stop()
                    Me.TopMost = True
                    Me.TopMost = False
                    fm2.TopMost = True
                    fm2.TopMost = False

                    fm2_ToolStripStatusLabel.Text = "投稿が完了しました"
                    MsgBox("投稿が完了しました")
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs for every painted cell. The 足 text takes its colour from Fumen_Font_Color of the hidden
    ''' 譜面 value, and the Skill cells of the 30 rows Skill_Attack marked in スキル対象 get the highlight
    ''' colours.
    ''' </summary>
    Private Sub DataGridView1_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridView1.CellFormatting
        Dim dgv As DataGridView = CType(sender, DataGridView)
        If dgv.Columns(e.ColumnIndex).Name = "足" Then
            e.CellStyle.ForeColor = Fumen_Font_Color(dgv.Rows(e.RowIndex).Cells("譜面").Value)
            e.CellStyle.SelectionForeColor = Fumen_Font_Color(dgv.Rows(e.RowIndex).Cells("譜面").Value)
        End If

        If dgv.Columns(e.ColumnIndex).Name = "Skill" Then
            If dgv("スキル対象", e.RowIndex).Value = True Then
                e.CellStyle.ForeColor = Color.FromArgb(255, 255, 255, 100)
                e.CellStyle.SelectionForeColor = Color.FromArgb(255, 255, 255, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Configures DataGridView1 after make_score_list has bound it. A Columns(name) lookup returns
    ''' Nothing for a column the binding did not create, and the With blocks would then throw.
    ''' </summary>
    Private Sub Set_DataGridView()

        ' DoubleBuffered is protected on DataGridView, so it is set through reflection with
        ' NonPublic binding to reduce redraw flicker while scrolling a long list.
        Dim type As Type = GetType(DataGridView)
        Dim pi As System.Reflection.PropertyInfo = type.GetProperty(
            "DoubleBuffered",
            System.Reflection.BindingFlags.Instance Or
            System.Reflection.BindingFlags.NonPublic)
        pi.SetValue(DataGridView1, True, Nothing)

        Me.Controls.Add(DataGridView1)
        With DataGridView1
            .Dock = DockStyle.Fill
            .RowHeadersVisible = False
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToOrderColumns = False
            .AllowUserToResizeRows = False
            .AllowUserToResizeColumns = False
            .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            .ReadOnly = True
            .BackgroundColor = Color.FromArgb(255, 50, 50, 50)

            ' Header-click sorting is turned off so row order comes only from the sort string
            ' Set_Filter applies.
            For Each col As DataGridViewColumn In .Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End With


        With DataGridView1.DefaultCellStyle
            .ForeColor = System.Drawing.Color.White
            .Font = New Font("メイリオ", 12)
        End With


        With DataGridView1.DefaultCellStyle
            .BackColor = Color.FromArgb(255, 0, 0, 0)
            .SelectionBackColor = Color.FromArgb(255, 50, 50, 50)
        End With

        DataGridView1.GridColor = Color.DarkSlateGray

        With DataGridView1.AdvancedCellBorderStyle
            .Top = DataGridViewAdvancedCellBorderStyle.None
            .Bottom = DataGridViewAdvancedCellBorderStyle.Single
            .Left = DataGridViewAdvancedCellBorderStyle.Single
            .Right = DataGridViewAdvancedCellBorderStyle.None
        End With


        ' Columns hidden from here on stay in the table because CellFormatting and the filter
        ' expressions read them.
        With DataGridView1.Columns("ID")
            .Visible = False
        End With

        With DataGridView1.Columns("足")
            .Width = 50
            .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            .HeaderCell.Style.WrapMode = DataGridViewTriState.False
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            ' 12, not 13: Mono draws no cell text taller than its 22-px row.
            .DefaultCellStyle.Font = New Font("メイリオ", 12)

        End With

        With DataGridView1.Columns("足（データ用）")
            .Visible = False
        End With

        With DataGridView1.Columns("曲名")
            .DefaultCellStyle.Font = New Font("メイリオ", 11)
            .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            .Width = 240
            .Resizable = DataGridViewTriState.True
        End With

        With DataGridView1.Columns("譜面")
            .Visible = False
        End With

        With DataGridView1.Columns("譜面（データ用）")
            .Visible = False
        End With

        With DataGridView1.Columns("スコア")
            .Width = 95
            .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            .DefaultCellStyle.Format = "#,0"
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End With

        With DataGridView1.Columns("ランク")
            .HeaderText = ""
            .Width = 35
        End With

        With DataGridView1.Columns("ランク（データ用）")
            .Visible = False
        End With

        With DataGridView1.Columns("フルコン")
            .HeaderText = ""
            .Width = 22
        End With

        With DataGridView1.Columns("フルコン（データ用）")
            .Visible = False
        End With

        With DataGridView1.Columns("バージョン")
            .Visible = False
        End With

        With DataGridView1.Columns("SPDP")
            .Visible = False
        End With

        ' Two decimals match the truncation to hundredths in Skill_Attack.
        With DataGridView1.Columns("Skill")
            .Width = 60
            .DefaultCellStyle.Format = "0.00"
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End With

        With DataGridView1.Columns("スキル対象")
            .Visible = False
        End With
    End Sub

    ''' <summary>
    ''' Builds the left panel holding DataGridView2, bound to dt_view, and renders the row label
    ''' images that Set_Filter puts in its first column.
    ''' </summary>
    Private Sub Set_GUI_Left()

        Panel_Left = New Panel
        With Panel_Left
            .Dock = DockStyle.Left
            .BorderStyle = BorderStyle.None
            .Width = 128
        End With

        Me.Controls.Add(Panel_Left)

        TextBox_Left = New TextBox
        With TextBox_Left
            .Dock = DockStyle.Fill
            .Multiline = True
            .WordWrap = True
            .ScrollBars = ScrollBars.Vertical
        End With

        DataGridView2 = New DataGridView
        With DataGridView2
            .Dock = DockStyle.Fill
        End With

        ' Each label is drawn once into a fixed-size bitmap; text wider or taller than the given
        ' size is cut off, not scaled.
        Dim Image_Full_Combo As Bitmap = string_to_bitmap("フルコン", New Font("ＭＳ Ｐゴシック", 11), 54, 16)
        imgstr_no_full = string_to_bitmap("NO", New Font("Meiryo UI", 13), 32, 22)
        imgstr_ALL = string_to_bitmap("全体", New Font("Meiryo UI", 13), 40, 22)
        Dim Image_ClearLank As Bitmap = string_to_bitmap("ランク", New Font("ＭＳ Ｐゴシック", 11), 40, 16)
        Dim Image_NP As Bitmap = string_to_bitmap("N/P", New Font("メイリオ", 13), 28, 22)
        imgstr_MAX = string_to_bitmap("最高", New Font("Meiryo UI", 13), 40, 22)
        imgstr_MIN = string_to_bitmap("最低", New Font("Meiryo UI", 13), 40, 22)
        imgstr_AVG = string_to_bitmap("平均", New Font("Meiryo UI", 13), 40, 22)
        imgstr_Skill = string_to_bitmap("Skill", New Font("Meiryo UI", 13), 40, 22)

        dt_view = New DataTable
        dt_view.Columns.Add("項目名", GetType(Bitmap))
        dt_view.Columns.Add("データ")

        ' DataGridView2 generates its two columns from dt_view when bound below, and the width
        ' settings after it depend on those columns. Set_Filter replaces this placeholder row.
        dt_view.Rows.Add(Nothing, 1)


        With DataGridView2
            .DataSource = dt_view
            .DefaultCellStyle.BackColor = Color.Black
            .DefaultCellStyle.ForeColor = Color.White
            .DefaultCellStyle.Font = New Font("メイリオ", 10)
            .DefaultCellStyle.SelectionBackColor = Color.FromArgb(255, 50, 50, 50)

            .GridColor = Color.DarkSlateGray

            With .AdvancedCellBorderStyle
                .Top = DataGridViewAdvancedCellBorderStyle.None
                .Bottom = DataGridViewAdvancedCellBorderStyle.Single
                .Left = DataGridViewAdvancedCellBorderStyle.Single
                .Right = DataGridViewAdvancedCellBorderStyle.None
            End With

            .AllowUserToAddRows = False
            .RowHeadersVisible = False
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            .AllowUserToOrderColumns = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False
            .BackgroundColor = Color.FromArgb(255, 50, 50, 50)
        End With

        Panel_Left.Controls.Add(DataGridView2)
        ' Column 0 holds the label images and column 1 the counts.
        DataGridView2.Columns(0).Width = 50
        DataGridView2.Columns(1).Width = 75
        DataGridView2.Columns(1).SortMode = DataGridViewColumnSortMode.NotSortable

    End Sub

    ''' <summary>
    ''' Builds the collapsible right panel of filter groups in a top-down FlowLayoutPanel. Each
    ''' group gets its boxes first and its CheckBox_ALL last, after which CheckBox_ALL_Click is
    ''' called once. The controls get no filter handlers until Set_Filter_Function runs.
    ''' </summary>
    Private Sub Set_GUI_Right()
        Panel_Right = New Panel

        With Panel_Right
            .AutoScroll = False
            .Dock = DockStyle.Right
            .BorderStyle = BorderStyle.FixedSingle
            .Width = 250
            .AutoScroll = True
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0, 0, 0, 0)

        End With

        Me.Controls.Add(Panel_Right)

        FlowLayoutPanel_Right = New FlowLayoutPanel
        With FlowLayoutPanel_Right
            .Dock = DockStyle.Top
            .BorderStyle = BorderStyle.None
            .FlowDirection = FlowDirection.TopDown
            .AutoScroll = False
            .Width = 234
            .Height = 607
            .Margin = New Padding(0, 0, 0, 0)
            .Padding = New Padding(-2, 7, 0, 0)
        End With
        Panel_Right.Controls.Add(FlowLayoutPanel_Right)

        GroupBox_SPDP = New GroupBox_EX("SP/DP")
        With GroupBox_SPDP
            .Width = 110
            .Height = 37
            .Margin = New Padding(3, 3, 3, 3)
            .Location = New Point(3, 3)
        End With

        FlowLayoutPanel_Right.Controls.Add(GroupBox_SPDP)

        ' Both SP and DP start checked; Set_Filter_Control later overwrites them with saved
        ' values.
        For i As Integer = 0 To 1
            CheckBox_SPDP(i) = New CheckBox_EX()
            CheckBox_SPDP(i).Text = If(i = 0, "SP", "DP")
            CheckBox_SPDP(i).Checked = True
            GroupBox_SPDP.ItemAdd_InnerPanel(CheckBox_SPDP(i))
        Next

        GroupBox_Level = New GroupBox_EX("レベル")
        With GroupBox_Level
            .Width = 110
            .Height = 227

        End With
        FlowLayoutPanel_Right.Controls.Add(GroupBox_Level)

        ' Labels run from 足1 to 足19, so box i reads as level i + 1, the value Set_Filter excludes.
        For i As Integer = 0 To 18
            CheckBox_Level(i) = New CheckBox_EX()
            CheckBox_Level(i).Text = "足" & i + 1
            GroupBox_Level.ItemAdd_InnerPanel(CheckBox_Level(i))
        Next


        GroupBox_Level.ItemAdd_InnerPanel(GroupBox_Level.CheckBox_ALL)
        GroupBox_Level.CheckBox_ALL_Click(New Object, New System.EventArgs)

        GroupBox_Fumen = New GroupBox_EX("譜面")
        With GroupBox_Fumen
            .Width = 110
            .Height = 80
        End With
        FlowLayoutPanel_Right.Controls.Add(GroupBox_Fumen)

        For i As Integer = 0 To 4
            CheckBox_Fumen(i) = New CheckBox_EX()
            Select Case i
                Case 0
                    CheckBox_Fumen(i).Text = "習"
                Case 1
                    CheckBox_Fumen(i).Text = "楽"
                Case 2
                    CheckBox_Fumen(i).Text = "踊"
                Case 3
                    CheckBox_Fumen(i).Text = "激"
                Case 4
                    CheckBox_Fumen(i).Text = "鬼"
            End Select
            GroupBox_Fumen.ItemAdd_InnerPanel(CheckBox_Fumen(i))
        Next

        GroupBox_Fumen.ItemAdd_InnerPanel(GroupBox_Fumen.CheckBox_ALL)
        GroupBox_Fumen.CheckBox_ALL_Click(New Object, New System.EventArgs)

        GroupBox_Version = New GroupBox_EX("バージョン")
        With GroupBox_Version
            .Width = 110
            .Height = 227

        End With
        FlowLayoutPanel_Right.Controls.Add(GroupBox_Version)

        ' Boxes are added from 17 down to 0 so the newest label comes first in the group, while
        ' each index keeps its バージョン value i + 1. For example, 1st at index 0 filters "バージョン <>1".
        For i As Integer = 17 To 0 Step -1
            CheckBox_Version(i) = New CheckBox_EX
            GroupBox_Version.ItemAdd_InnerPanel(CheckBox_Version(i))
            Select Case i
                Case 17
                    CheckBox_Version(i).Text = "A20P"
                Case 16
                    CheckBox_Version(i).Text = "A20"
                Case 15
                    CheckBox_Version(i).Text = "A"
                Case 14
                    CheckBox_Version(i).Text = "2014"
                Case 13
                    CheckBox_Version(i).Text = "2013"
                Case 12
                    CheckBox_Version(i).Text = "X3"
                Case 11
                    CheckBox_Version(i).Text = "X2"
                Case 10
                    CheckBox_Version(i).Text = "X"
                Case 9
                    CheckBox_Version(i).Text = "SN2"
                Case 8
                    CheckBox_Version(i).Text = "SN"
                Case 7
                    CheckBox_Version(i).Text = "EXT"
                Case 6
                    CheckBox_Version(i).Text = "MAX2"
                Case 5
                    CheckBox_Version(i).Text = "MAX"
                Case 4
                    CheckBox_Version(i).Text = "5th"
                Case 3
                    CheckBox_Version(i).Text = "4th"
                Case 2
                    CheckBox_Version(i).Text = "3rd"
                Case 1
                    CheckBox_Version(i).Text = "2nd"
                Case 0
                    CheckBox_Version(i).Text = "1st"
            End Select
        Next

        CheckBox_Version(6).Width = 54
        With CheckBox_Version(17)
            .Width = 52
            .Padding = New Padding(0, 0, 0, -10)
        End With

        For i As Integer = 0 To 7
            CheckBox_Version(i).Margin = New Padding(0, 1, 0, 0)
        Next

        GroupBox_Version.ItemAdd_InnerPanel(GroupBox_Version.CheckBox_ALL)
        GroupBox_Version.CheckBox_ALL.Margin = New Padding(0, 10, 0, 0)
        GroupBox_Version.CheckBox_ALL_Click(New Object, New System.EventArgs)

        GroupBox_ClearLank = New GroupBox_EX("クリアランク")
        With GroupBox_ClearLank
            .Width = 110
            .Height = 209
            .Padding = New Padding(0, 3, 0, 0)

        End With

        FlowLayoutPanel_Right.Controls.Add(GroupBox_ClearLank)

        ' Added from AAA (16) down to N/P (0), so the group lists ranks best first; each index is
        ' the rank code itself.
        For i As Integer = 16 To 0 Step -1
            CheckBox_ClearLank(i) = New CheckBox_EX
            With CheckBox_ClearLank(i)
                Select Case i
                    Case 16
                        .Text = "AAA"
                    Case 15
                        .Text = "AA+"
                    Case 14
                        .Text = "AA"
                    Case 13
                        .Text = "AA-"
                    Case 12
                        .Text = "A+"
                    Case 11
                        .Text = "A"
                    Case 10
                        .Text = "A-"
                    Case 9
                        .Text = "B+"
                    Case 8
                        .Text = "B"
                    Case 7
                        .Text = "B-"
                    Case 6
                        .Text = "C+"
                    Case 5
                        .Text = "C"
                    Case 4
                        .Text = "C-"
                    Case 3
                        .Text = "D+"
                    Case 2
                        .Text = "D"
                    Case 1
                        .Text = "E"
                    Case 0
                        .Text = "N/P"
                End Select
            End With
            GroupBox_ClearLank.ItemAdd_InnerPanel(CheckBox_ClearLank(i))
        Next

        GroupBox_ClearLank.ItemAdd_InnerPanel(GroupBox_ClearLank.CheckBox_ALL)
        GroupBox_ClearLank.CheckBox_ALL_Click(New Object, New EventArgs)

        GroupBox_FullCombo = New GroupBox_EX("フルコンボ")
        With GroupBox_FullCombo
            .Width = 110
            .Height = 82
            .Padding = New Padding(0, 3, 0, 0)
        End With
        FlowLayoutPanel_Right.Controls.Add(GroupBox_FullCombo)

        ' Added from MFC (4) down to 未 (0). Index 1, GFC, filters code 3, the value GetFull
        ' returns for the good image.
        For i As Integer = 4 To 0 Step -1
            CheckBox_FullCombo(i) = New CheckBox_EX
            With CheckBox_FullCombo(i)
                Select Case i
                    Case 4
                        .Text = "MFC"
                    Case 3
                        .Text = "PFC"
                    Case 2
                        .Text = "FC"
                    Case 1
                        .Text = "GFC"
                    Case 0
                        .Text = "未"
                End Select
            End With
            GroupBox_FullCombo.ItemAdd_InnerPanel(CheckBox_FullCombo(i))
        Next


        GroupBox_FullCombo.ItemAdd_InnerPanel(GroupBox_FullCombo.CheckBox_ALL)
        GroupBox_FullCombo.CheckBox_ALL_Click(New Object, New System.EventArgs)

        Groupbox_Score = New GroupBox_EX("スコア条件")
        With Groupbox_Score
            .Width = 110
            .Height = 92
            .InnerPanel.FlowDirection = FlowDirection.TopDown
        End With

        FlowLayoutPanel_Right.Controls.Add(Groupbox_Score)

        CheckBox_Score = New CheckBox_EX
        With CheckBox_Score
            .Text = "スコアで絞り込む"
            .Margin = New Padding(3, 6, 0, 3)
            .AutoSize = True
        End With
        Groupbox_Score.ItemAdd_InnerPanel(CheckBox_Score)

        ' Upper and lower bounds of an inclusive score range, used only while CheckBox_Score is
        ' checked.
        FlowLayoutPanel_Score1 = New FlowLayoutPanel_Score("最高", 1000000)
        Groupbox_Score.ItemAdd_InnerPanel(FlowLayoutPanel_Score1)

        FlowLayoutPanel_Score2 = New FlowLayoutPanel_Score("最低", 0)
        Groupbox_Score.ItemAdd_InnerPanel(FlowLayoutPanel_Score2)

        Groupbox_Sort = New GroupBox_EX("ソート条件")
        With Groupbox_Sort
            .Width = 110
            .Height = 105
            .InnerPanel.Padding = New Padding(0, 5, 0, 0)
        End With

        FlowLayoutPanel_Right.Controls.Add(Groupbox_Sort)

        ' Index order is also the number Save_Filter stores under SORT: 0 is score descending, 1
        ' ascending, 2 no sort and 3 skill descending. None starts checked; Set_Filter_Control
        ' checks one.
        For i As Integer = 0 To 3
            RadioButton_Sort(i) = New RadioButton
            With RadioButton_Sort(i)
                Select Case i
                    Case 0
                        .Text = "スコア降順(↓)"
                    Case 1
                        .Text = "スコア昇順(↑)"
                    Case 2
                        .Text = "ソートなし"
                    Case 3
                        .Text = "スキル降順"
                End Select


                .AutoSize = False
                .Width = 95
                .Height = 16
                .Anchor = AnchorStyles.None

                .AutoCheck = True
                .Checked = False
                .Margin = New Padding(6, 2, 0, 3)
            End With

            Groupbox_Sort.ItemAdd_InnerPanel(RadioButton_Sort(i))

        Next

        Dim Groupbox_Preset As New GroupBox_EX("プリセット")
        With Groupbox_Preset
            .Width = 110
            .Height = 77

            .InnerPanel.FlowDirection = FlowDirection.TopDown
        End With
        FlowLayoutPanel_Right.Controls.Add(Groupbox_Preset)

        ComboBox_Preset = New ComboBox()
        With ComboBox_Preset
            .Width = 97
            .Text = ""
            .Margin = New Padding(3, 8, 3, 3)
        End With

        Groupbox_Preset.ItemAdd_InnerPanel(ComboBox_Preset)

        Button_Preset = New Button
        With Button_Preset
            .Text = "保存"

            .Anchor = AnchorStyles.Right
            .Width = 40
        End With

        Groupbox_Preset.ItemAdd_InnerPanel(Button_Preset)

        Button_Panel_Right_Close = New Button
        With Button_Panel_Right_Close
            .Text = "<"
            .Dock = DockStyle.Left
            .Margin = New Padding(0, 0, 0, 0)
            .Width = 13
            .TextAlign = ContentAlignment.MiddleCenter
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .FlatAppearance.BorderColor = Color.FromKnownColor(KnownColor.Control)
        End With

        Panel_Right.Controls.Add(Button_Panel_Right_Close)

        Dim Color_ForeColor As Color = Color.FromArgb(255, 225, 225, 225)
        Dim Color_BackColor As Color = Color.FromArgb(255, 50, 50, 85)


        Button_Panel_Right_Close.ForeColor = Color_ForeColor
        Panel_Right.BackColor = Color_BackColor


        ' Colours child text by comparing type names, so the compared string depends on the
        ' project's root namespace. For each control inside a group, the inner loop sets its
        ' ForeColor once per grandchild, so the last grandchild decides. The preset group ends
        ' with Button_Preset and so gets the default control text colour.
        For Each ele_control As Control In FlowLayoutPanel_Right.Controls
            If ele_control.GetType.ToString = "DDR_Score_Manager_For_Windows.GroupBox_EX" Then
                ele_control.ForeColor = Color_ForeColor
                For Each ele_sub As Control In ele_control.Controls
                    For Each ele_sub_sub As Control In ele_sub.Controls
                        If ele_sub_sub.GetType.ToString <> "System.Windows.Forms.Button" Then
                            ele_sub.ForeColor = Color_ForeColor
                        Else
                            ele_sub.ForeColor = Color.FromKnownColor(KnownColor.ControlText)

                        End If
                    Next
                Next
            End If
        Next


    End Sub

    Private Sub Set_MyWindow()
        Me.DoubleBuffered = True
        Me.Size = New Size(915, 674)
        Me.MinimumSize = New Size(0, 674)
        Me.Text = "DDR Score Manager For Windows"
    End Sub

    ''' <summary>
    ''' Saves the current filter as Last.ini on every normal close. When the updater was launched,
    ''' flg_update is False and nothing is written.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If flg_update Then
            INI_DATA_SAVE(DT_Filter, System.IO.Path.Combine(Application.StartupPath, "filter_setting", "Last.ini"))
        End If
    End Sub

    ''' <summary>
    ''' Start-up order matters: version check and song-list download, settings and filter files,
    ''' base score table padded to cover every song, DataSet relation, grid build, UI panels, filter
    ''' wiring and restore, preset list, then rival menus. An empty DDR_CODE(0) closes the form
    ''' before any of the score data is loaded.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        MsgBox(Now.ToString("yyyyMMdd_HHmmss"))


        ' When App_Update returns True, this starts the updater program and leaves; flg_update
        ' stays False so the closing handler saves no filter.
        If App_Update() Then
            System.Diagnostics.Process.Start(System.IO.Path.Combine(Application.StartupPath, "DDRSMFW_UPDATE.exe"))
            flg_update = False
            Me.Close()
            Application.ExitThread()

        Else
            flg_update = True
            ' Sets the per-user FEATURE_BROWSER_EMULATION value for this executable's file name
            ' before any WebBrowser is created. An executable renamed on disk no longer matches
            ' the entry.
            My.Computer.Registry.SetValue(
            "HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION",
            "DDR_Score_Manager_For_Windows.exe",
            10001)

            Dim bottomStatus As StatusStrip
            bottomStatus = New StatusStrip()

            ToolStripStatusLabel1 = New ToolStripStatusLabel()

            With bottomStatus
                .Dock = DockStyle.Bottom
            End With

            bottomStatus.Items.Add(ToolStripStatusLabel1)

            ' Must come after ToolStripStatusLabel1 exists, since it writes the list version
            ' there, and before Load_Fumen_List, so a newly downloaded CSV is the one read.
            Update_Fumen_List()

            ' Held True until the controls have been restored from DT_Filter, so the Set_Filter
            ' calls triggered meanwhile do not save.
            flg_isLoading = True
            INI_Road_USER_INFO()
            INI_Road_FILTER_SETTING()
            DT_Setting = New DataTable
            DT_Setting = INI_READ2(System.IO.Path.Combine(Application.StartupPath, "settei.ini"), DT_Setting)
            DT_Filter = New DataTable
            ' The filter file name comes from the settings table's FILTER section, falling back to
            ' デフォルト.ini in the filter_setting folder.
            DT_Filter = INI_READ2(System.IO.Path.Combine(Application.StartupPath, "filter_setting", INI_DATA_READ(DT_Setting, "FILTER", "filename", "デフォルト.ini")), DT_Filter)

            If DDR_CODE(0) = "" Then
                MsgBox("DDRコードが登録されていないため、アプリケーションを起動できません。")
                Me.Close()
                Exit Sub
            End If

            Get_Image_Bitmap()
            Set_Color_Palet()

            DataTable_Fumen_List = Load_Fumen_List()

            DataTable_Score_Base_List(0) = Load_Score_Base_List(0, DDR_CODE(0))

            Dim Fumen_arr() As String = {"bSP", "BSP", "DSP", "ESP", "CSP", "BDP", "DDP", "EDP", "CDP"}

            ' Every song in the list must have a row in the base score table before the relation
            ' is added; otherwise the relation's foreign-key check fails and make_score_list finds
            ' no parent row. Missing songs get zero score, rank and combo for all nine charts.
            ' They are inserted at index i, or i - 1 after the first, so a song missing at list
            ' index 5 lands at position 4.
            For i As Integer = 0 To DataTable_Fumen_List.Rows.Count - 1
                Dim simple_Row As DataRow = DataTable_Fumen_List.Rows(i)

                If DataTable_Score_Base_List(0).Select("ID= '" & simple_Row("ID") & "'").Count = 0 Then
                    Dim insert_row As DataRow = DataTable_Score_Base_List(0).NewRow()
                    insert_row("ID") = simple_Row("ID")
                    insert_row("Name") = simple_Row("Name")
                    For ii = 0 To 8
                        insert_row(Fumen_arr(ii) & "_Score") = 0
                        insert_row(Fumen_arr(ii) & "_Rank") = 0
                        insert_row(Fumen_arr(ii) & "_Full") = 0
                    Next

                    DataTable_Score_Base_List(0).Rows.InsertAt(insert_row, If(i = 0, i, i - 1))

                End If

            Next

            ds = New DataSet
            ds.Tables.Add(DataTable_Fumen_List)
            ds.Tables.Add(DataTable_Score_Base_List(0))

            ' The parent is the base score table and the child the song list, both keyed on ID;
            ' make_score_list reaches each song's scores through GetParentRow("TEST"). Adding the
            ' relation also requires the base table's IDs to be unique.
            ds.Relations.Add("TEST", DataTable_Score_Base_List(0).Columns("ID"), DataTable_Fumen_List.Columns("ID"))

            ' Created before make_score_list, which binds it, and configured by Set_DataGridView
            ' only after the binding has produced columns.
            DataGridView1 = New DataGridView
            make_score_list()

            Set_DataGridView()
            Set_MyWindow()
            Set_GUI_Right()
            Set_GUI_Left()
            Set_GUI_Top()


            Me.Controls.Add(bottomStatus)

            ' Radio 3 is wired only here, since Set_Filter_Function's loop covers radios 0 to 2.
            For i As Integer = 0 To 3
                AddHandler RadioButton_Sort(i).CheckedChanged, AddressOf set_Filter_For_RadioButton
            Next

            ' Set_Filter_Control changes many checkboxes, and each change goes through
            ' Set_Filter_Sub to Set_Filter; flg_isLoading keeps those runs from saving.
            Set_Filter_Function()

            flg_filter = True
            Set_Filter()
            Set_Filter_Control()

            flg_isLoading = False

            Dim file_name_list() As String = Get_File_Names(System.IO.Path.Combine(Application.StartupPath, "filter_setting"))

            For Each Item As String In file_name_list

                Dim preset_name As String = System.IO.Path.GetFileNameWithoutExtension(Item)
                ' Last.ini is the auto-saved filter, so it is not offered as a preset.
                If preset_name <> "Last" Then
                    ComboBox_Preset.Items.Add(preset_name)
                End If
            Next


            ' First Set_Filter with flg_isLoading False, so it also writes the restored control
            ' state into DT_Filter.
            Set_Filter()

            ' Every rival slot gets a menu item, but a score table and a click handler only when
            ' its code is not empty.
            For i As Integer = 1 To 10
                Menu_Rival_Item(i) = New ToolStripMenuItem
                Menu_Rival_Item(i).Text = DDR_CODE(i) & "(" & DancerName(i) & ")"

                Menu_Rival.DropDownItems.Add(Menu_Rival_Item(i))
                If DDR_CODE(i) <> "" Then
                    DataTable_Score_Base_List(i) = Load_Score_Base_List(i, DDR_CODE(i))
                    AddHandler Menu_Rival_Item(i).Click, AddressOf rival_test

                End If

            Next

            Me.Height = 695

        End If

    End Sub
    ''' <summary>
    ''' Shows the first eight characters of the item text, which begins with the rival's code.
    ''' </summary>
    Private Sub rival_test(sender As Object, e As EventArgs)
        MsgBox(Strings.Left(CType(sender, ToolStripMenuItem).Text, 8))
    End Sub
    ''' <summary>
    ''' Rebuilds DataTable_Score_List from the song list and the related base score rows, runs
    ''' Skill_Attack over it and binds it to DataGridView1. The nine chart prefixes in Fumen_arr set
    ''' the column order: five SP charts, then four DP charts.
    ''' </summary>
    Private Sub make_score_list()

        If Not DataTable_Score_List Is Nothing Then DataTable_Score_List.Dispose()

        DataTable_Score_List = New DataTable
        DataTable_Score_List.Columns.Add("ID", GetType(String))
        DataTable_Score_List.Columns.Add("足", GetType(String))
        DataTable_Score_List.Columns.Add("足（データ用）", GetType(Integer))
        DataTable_Score_List.Columns.Add("曲名", GetType(String))
        DataTable_Score_List.Columns.Add("譜面", GetType(Integer))
        DataTable_Score_List.Columns.Add("譜面（データ用）", GetType(Integer))
        DataTable_Score_List.Columns.Add("スコア", GetType(Integer))
        DataTable_Score_List.Columns.Add("ランク", GetType(Bitmap))
        DataTable_Score_List.Columns.Add("ランク（データ用）", GetType(Integer))
        DataTable_Score_List.Columns.Add("フルコン", GetType(Bitmap))
        DataTable_Score_List.Columns.Add("フルコン（データ用）", GetType(Integer))
        DataTable_Score_List.Columns.Add("バージョン", GetType(Integer))
        DataTable_Score_List.Columns.Add("SPDP", GetType(Integer))
        DataTable_Score_List.Columns.Add("Skill", GetType(Double))
        DataTable_Score_List.Columns.Add("スキル対象", GetType(Boolean))

        Dim Fumen_arr() As String = {"bSP", "BSP", "DSP", "ESP", "CSP", "BDP", "DDP", "EDP", "CDP"}

        For Each simple_Row As DataRow In DataTable_Fumen_List.Rows
            Dim score_row As DataRow = simple_Row.GetParentRow("TEST")

            For i As Integer = 0 To 8
                ' Charts whose level is 0 or less get no row.
                If simple_Row("Level_" & Fumen_arr(i)) > 0 Then
                    ' Values for chart index i. For example, i = 6 (DDP) with level 12 gives 足
                    ' "12''", 足（データ用） 12, 譜面 6 - 4 = 2, 譜面（データ用） 6 and SPDP 1. SP charts keep 譜面 =
                    ' i (0 to 4) and a single apostrophe. Skill and スキル対象 start at 0 and False for
                    ' Skill_Attack to fill.
                    DataTable_Score_List.Rows.Add(
                    simple_Row("ID"),
                    simple_Row("Level_" & Fumen_arr(i)) & If(i < 5, "' ", "''"),
                    simple_Row("Level_" & Fumen_arr(i)),
                    simple_Row("Name"),
                    If(i < 5, i, i - 4),
                    i,
                    score_row(Fumen_arr(i) & "_Score"),
                    img_rank(score_row(Fumen_arr(i) & "_Rank")),
                    score_row(Fumen_arr(i) & "_Rank"),
                    img_full(score_row(Fumen_arr(i) & "_Full")),
                    score_row(Fumen_arr(i) & "_Full"),
                    simple_Row("Ver"),
                    If(i < 5, 0, 1),
                    0,
                    False
                    )
                End If
            Next
        Next

        ' Needs the finished rows and sets スキル対象 on them, so it runs before binding.
        Skill_Attack()

        DataGridView1.DataSource = DataTable_Score_List
    End Sub

    '最新のアプリバージョンを調べ、更新されていればTrueを返す。
    Private Function App_Update() As Boolean

        ' Downloads the remote version file into the update folder and compares its first line
        ' with the first line of the local app_ver_now.txt. It returns True only when the user
        ' answers Yes; the other paths end without Return and yield False. Download and file
        ' errors are not caught here and reach Form1_Load.
        Dim update_host As String = My.Settings.UpdateHost

        'リモートファイルをダウンロード
        Dim wc As New System.Net.WebClient()
        wc.DownloadFile(
            update_host & "app_ver_new.txt",
            System.IO.Path.Combine(Application.StartupPath, "update", "app_ver_new.txt"))
        Dim sr_remote As New System.IO.StreamReader(System.IO.Path.Combine(Application.StartupPath, "update", "app_ver_new.txt"), System.Text.Encoding.Default)
        Dim Remote_Ver As String = sr_remote.ReadLine
        sr_remote.Close()

        Dim sr_local As New System.IO.StreamReader(System.IO.Path.Combine(Application.StartupPath, "update", "app_ver_now.txt"), System.Text.Encoding.Default)
        Dim Local_Ver As String = sr_local.ReadLine
        sr_local.Close()


        ' The comparison is string equality only, not ordering: a local 1.2 against a remote 1.1
        ' still offers the update.
        If Local_Ver = Remote_Ver Then
            wc.Dispose()
        Else
            If MsgBox("最新バージョン（" & Remote_Ver & "）が見つかりました。更新しますか？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                Return True
            Else
                wc.Dispose()
            End If
        End If
    End Function


    ''リモートリポジトリーの譜面リストをチェックし、最新であればすぐ終了---

    Private Sub Update_Fumen_List()

        ' Runs the same check as App_Update for the song list. The remote version line is fetched
        ' into fumen_list; if it differs from list_ver_now.txt, Fumen_List.csv is downloaded and
        ' the new version written. The CSV is fetched before the version file is rewritten, so a
        ' failed download leaves the old version and the check repeats on the next start.
        Dim update_host As String = My.Settings.UpdateHost

        'リモートファイルをダウンロード
        Dim wc As New System.Net.WebClient()
        wc.DownloadFile(
            update_host & "list_ver_check.txt",
            System.IO.Path.Combine(Application.StartupPath, "fumen_list", "list_ver_check.txt"))
        Dim sr_remote As New System.IO.StreamReader(System.IO.Path.Combine(Application.StartupPath, "fumen_list", "list_ver_check.txt"), System.Text.Encoding.Default)
        Dim Remote_Ver As String = sr_remote.ReadLine
        sr_remote.Close()

        Dim sr_local As New System.IO.StreamReader(System.IO.Path.Combine(Application.StartupPath, "fumen_list", "list_ver_now.txt"), System.Text.Encoding.Default)
        Dim Local_Ver As String = sr_local.ReadLine
        sr_local.Close()

        If Local_Ver = Remote_Ver Then
            ToolStripStatusLabel1.Text = "譜面リストバージョン：" & Local_Ver & "　最新版です"

        Else
            ToolStripStatusLabel1.Text = "譜面リストバージョン：" & Remote_Ver & "　最新版に更新しました"
            wc.DownloadFile(update_host & "Fumen_List.csv", System.IO.Path.Combine(Application.StartupPath, "fumen_list", "Fumen_List.csv"))
            Dim sw As New System.IO.StreamWriter(System.IO.Path.Combine(Application.StartupPath, "fumen_list", "list_ver_now.txt"), False, System.Text.Encoding.Default)
            sw.Write(Remote_Ver)
            sw.Close()
        End If
        wc.Dispose()

    End Sub

    ''' <summary>
    ''' With all = True, resets every control to the default state: everything checked, score filter
    ''' off with a range of 0 to 1000000, and no sort. Otherwise it copies DT_Filter into the
    ''' controls, using the same defaults for missing keys. Each assignment raises CheckedChanged,
    ''' so callers either remove the handlers or clear flg_filter first.
    ''' </summary>
    Private Sub Set_Filter_Control(Optional ByVal all As Boolean = False)

        If all = True Then

            For i As Integer = 0 To 1
                CheckBox_SPDP(i).Checked = True
            Next
            For i As Integer = 0 To 18
                CheckBox_Level(i).Checked = True
            Next

            For i As Integer = 0 To 4
                CheckBox_Fumen(i).Checked = True
            Next

            For i As Integer = 0 To 17
                CheckBox_Version(i).Checked = True
            Next
            For i As Integer = 0 To 16
                CheckBox_ClearLank(i).Checked = True
            Next
            For i As Integer = 0 To 4
                CheckBox_FullCombo(i).Checked = True
            Next

            CheckBox_Score.Checked = False
            FlowLayoutPanel_Score1.TextBox.Text = 1000000
            FlowLayoutPanel_Score2.TextBox.Text = 0

            RadioButton_Sort(2).Checked = True

        Else

            For i As Integer = 0 To 1
                CheckBox_SPDP(i).Checked = INI_DATA_READ(DT_Filter, "SPDP", i, True)
            Next
            For i As Integer = 0 To 18
                If INI_DATA_READ(DT_Filter, "LEVEL", i, True) Then
                    CheckBox_Level(i).Checked = True
                Else
                    CheckBox_Level(i).Checked = False
                End If
            Next

            For i As Integer = 0 To 4
                CheckBox_Fumen(i).Checked = INI_DATA_READ(DT_Filter, "FUMEN", i, True)
            Next

            For i As Integer = 0 To 17
                CheckBox_Version(i).Checked = INI_DATA_READ(DT_Filter, "VER", i, True)
            Next
            For i As Integer = 0 To 16
                CheckBox_ClearLank(i).Checked = INI_DATA_READ(DT_Filter, "RANK", i, True)
            Next
            For i As Integer = 0 To 4
                CheckBox_FullCombo(i).Checked = INI_DATA_READ(DT_Filter, "FULL", i, True)
            Next

            CheckBox_Score.Checked = INI_DATA_READ(DT_Filter, "SCORE", 0, True)
            FlowLayoutPanel_Score1.TextBox.Text = CInt(INI_DATA_READ(DT_Filter, "SCORE", "MAX", 1000000))
            FlowLayoutPanel_Score2.TextBox.Text = CInt(INI_DATA_READ(DT_Filter, "SCORE", "MIN", 0))


            ' All radios are cleared before one is checked, so a stale selection cannot remain. A
            ' stored SORT value outside 0 to 3 raises an index error.
            For i As Integer = 0 To 3
                RadioButton_Sort(i).Checked = False
            Next

            RadioButton_Sort(INI_DATA_READ(DT_Filter, "SORT", "SORT", 2)).Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Recolours all four sort buttons, green for the checked one. Changing the selection raises
    ''' CheckedChanged on both the old and the new button, so only the now-checked sender triggers
    ''' Set_Filter, giving one refilter per change.
    ''' </summary>
    Public Sub set_Filter_For_RadioButton(sender As Object, e As EventArgs)
        For i As Integer = 0 To 3
            RadioButton_Sort(i).ForeColor = If(RadioButton_Sort(i).Checked, Color.FromArgb(255, 0, 255, 0), Color.FromArgb(255, 175, 175, 175))
            RadioButton_Sort(i).Refresh()
        Next

        If CType(sender, RadioButton).Checked Then Set_Filter()
    End Sub

    Public Sub Set_Filter_Sub(sender As Object, e As EventArgs)
        ' Repaints the box first so its new state shows while the filter is rebuilt.
        CType(sender, CheckBox_EX).Refresh()

        Set_Filter()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid filter from the controls and refreshes the summary. It first syncs each
    ''' group's ALL box with flg_filter False, so changes made there do not re-enter. Each unchecked
    ''' box adds an exclusion joined by AND; for example, unchecking DP and level 1 gives "SPDP
    ''' &lt;&gt;1 AND 足（データ用） &lt;&gt;1". With all boxes checked and no score filter the filter
    ''' stays empty, which shows every row.
    ''' </summary>
    Public Sub Set_Filter()


        If flg_filter = False Then Exit Sub
        flg_filter = False
        all_check_check(CheckBox_Level, 18, GroupBox_Level)
        all_check_check(CheckBox_Fumen, 4, GroupBox_Fumen)
        all_check_check(CheckBox_Version, 17, GroupBox_Version)
        all_check_check(CheckBox_ClearLank, 16, GroupBox_ClearLank)
        all_check_check(CheckBox_FullCombo, 4, GroupBox_FullCombo)

        flg_filter = True

        ' Starts as Nothing. VB's string comparison treats Nothing as equal to "", so the first
        ' clause takes the branch without a leading AND.
        Dim Str_Filter As String
        For i As Integer = 0 To 1
            If CheckBox_SPDP(i).Checked = False Then
                If Str_Filter <> "" Then
                    Str_Filter = Str_Filter & " AND SPDP <>" & i
                Else
                    Str_Filter = "SPDP <>" & i
                End If
            End If
        Next
        For i As Integer = 0 To 18
            If CheckBox_Level(i).Checked = False Then
                If Str_Filter <> "" Then
                    Str_Filter = Str_Filter & " AND 足（データ用） <>" & i + 1
                Else
                    Str_Filter = "足（データ用） <> " & i + 1
                End If
            End If
        Next
        For i As Integer = 0 To 4
            If CheckBox_Fumen(i).Checked = False Then
                If Str_Filter <> "" Then
                    Str_Filter = Str_Filter & " AND 譜面 <>" & i
                Else
                    Str_Filter = "譜面 <>" & i
                End If
            End If
        Next

        For i As Integer = 0 To 17
            If CheckBox_Version(i).Checked = False Then
                If Str_Filter <> "" Then
                    Str_Filter = Str_Filter & " AND バージョン <>" & i + 1
                Else
                    Str_Filter = "バージョン <>" & i + 1
                End If
            End If
        Next
        For i As Integer = 0 To 16
            If CheckBox_ClearLank(i).Checked = False Then
                If Str_Filter <> "" Then
                    Str_Filter = Str_Filter & " AND ランク（データ用） <>" & i
                Else
                    Str_Filter = "ランク（データ用） <>" & i
                End If
            End If
        Next
        For i As Integer = 0 To 4
            If CheckBox_FullCombo(i).Checked = False Then
                If Str_Filter <> "" Then
                    ' Index 0 maps to code 0 and indices 1 to 4 map to codes 3 to 6, the values
                    ' GetFull produces.
                    Str_Filter = Str_Filter & " AND フルコン（データ用） <>" & If(i = 0, 0, i + 2)
                Else
                    Str_Filter = "フルコン（データ用） <>" & If(i = 0, 0, i + 2)
                End If
            End If
        Next
        If CheckBox_Score.Checked Then
            If Str_Filter <> "" Then
                ' Both bounds are inclusive and come from each panel's Score, which Test_Score
                ' updates only for numeric text.
                Str_Filter = Str_Filter & " AND スコア <= " & FlowLayoutPanel_Score1.Score & " AND スコア >=" & FlowLayoutPanel_Score2.Score
            Else
                Str_Filter = "スコア <= " & FlowLayoutPanel_Score1.Score & " AND スコア >=" & FlowLayoutPanel_Score2.Score
            End If
        End If

        Dim Str_Sort As String = ""
        If RadioButton_Sort(0).Checked Then Str_Sort = "スコア DESC"
        If RadioButton_Sort(1).Checked Then Str_Sort = "スコア ASC"
        If RadioButton_Sort(2).Checked Then Str_Sort = ""
        If RadioButton_Sort(3).Checked Then Str_Sort = "Skill DESC"


        ' A BindingSource over a DataTable works on the table's DefaultView, the same view
        ' DataGridView1 is bound through, so this Filter and Sort are what the grid shows.
        objBind = New BindingSource()
        objBind.DataSource = DataTable_Score_List
        objBind.Filter = Str_Filter
        objBind.Sort = Str_Sort

        If flg_isLoading = False Then
            Save_Filter()
        End If



        ' The counts use the same filter plus one equality each, so the summary matches the rows
        ' the grid shows.
        Dim rank_count(17) As Integer
        Dim full_count(7) As Integer
        For i As Integer = 0 To 16
            rank_count(i) = DataTable_Score_List.Select(Str_Filter & If(Str_Filter = "", "", " AND ") & "ランク（データ用）= " & i).Count

        Next
        For i As Integer = 0 To 6
            full_count(i) = DataTable_Score_List.Select(Str_Filter & If(Str_Filter = "", "", " AND ") & "フルコン（データ用）= " & i).Count
        Next
        Dim ALL_count As Integer = DataTable_Score_List.Select(Str_Filter).Count
        ' Rows with combo code 0 minus the unplayed ones (rank code 0). For example, 120 filtered
        ' rows without a combo, 40 of them unplayed, give 80 played without a combo.
        Dim NO_full As Integer = full_count(0) - rank_count(0)

        ' Summary layout: ranks 16 down to 1, combo codes 6 down to 3, played without combo,
        ' unplayed, total, a blank 1×1 spacer row, then the skill total.
        dt_view.Rows.Clear()

        For i As Integer = 16 To 1 Step -1
            dt_view.Rows.Add(img_rank(i), rank_count(i))
        Next

        dt_view.Rows.Add(img_full(6), full_count(6))
        dt_view.Rows.Add(img_full(5), full_count(5))
        dt_view.Rows.Add(img_full(4), full_count(4))
        dt_view.Rows.Add(img_full(3), full_count(3))

        dt_view.Rows.Add(imgstr_no_full, NO_full)

        dt_view.Rows.Add(img_rank(0), rank_count(0))

        dt_view.Rows.Add(imgstr_ALL, ALL_count)
        dt_view.Rows.Add(New Bitmap(1, 1), "")

        dt_view.Rows.Add(imgstr_Skill, SkillPoint)

    End Sub

    ''' <summary>
    ''' Writes every filter control into DT_Filter in memory. The sort choice is stored as the index
    ''' of the checked radio.
    ''' </summary>
    Private Sub Save_Filter()
        For i As Integer = 0 To 1
            INI_DATA_UPDATE(DT_Filter, "SPDP", i, CheckBox_SPDP(i).Checked)
        Next
        For i As Integer = 0 To 18
            INI_DATA_UPDATE(DT_Filter, "Level", i, CheckBox_Level(i).Checked)
        Next

        For i As Integer = 0 To 4
            INI_DATA_UPDATE(DT_Filter, "Fumen", i, CheckBox_Fumen(i).Checked)
        Next

        For i As Integer = 0 To 17
            INI_DATA_UPDATE(DT_Filter, "Ver", i, CheckBox_Version(i).Checked)
        Next
        For i As Integer = 0 To 16
            INI_DATA_UPDATE(DT_Filter, "Rank", i, CheckBox_ClearLank(i).Checked)
        Next
        For i As Integer = 0 To 4
            INI_DATA_UPDATE(DT_Filter, "Full", i, CheckBox_FullCombo(i).Checked)
        Next

        INI_DATA_UPDATE(DT_Filter, "Score", 0, CheckBox_Score.Checked)
        INI_DATA_UPDATE(DT_Filter, "score", "MAX", FlowLayoutPanel_Score1.TextBox.Text)
        INI_DATA_UPDATE(DT_Filter, "score", "MIN", FlowLayoutPanel_Score2.TextBox.Text)

        If RadioButton_Sort(0).Checked Then INI_DATA_UPDATE(DT_Filter, "Sort", "sort", 0)
        If RadioButton_Sort(1).Checked Then INI_DATA_UPDATE(DT_Filter, "Sort", "sort", 1)
        If RadioButton_Sort(2).Checked Then INI_DATA_UPDATE(DT_Filter, "Sort", "sort", 2)
        If RadioButton_Sort(3).Checked Then INI_DATA_UPDATE(DT_Filter, "Sort", "sort", 3)
    End Sub

    ''' <summary>
    ''' Draws white text from the top-left corner onto a new transparent bitmap of the given size.
    ''' The bitmap is returned to the caller, while the Graphics is disposed here.
    ''' </summary>
    Private Function string_to_bitmap(ByVal str As String, ByVal f As Font, ByVal width As Integer, ByVal height As Integer) As Bitmap
        Dim image As New Bitmap(width, height)
        Dim g As Graphics = Graphics.FromImage(image)
        g.DrawString(str, f, Brushes.White, 0, 0)

        g.Dispose()
        Return image
    End Function

    Private Function counttest(ByVal dt As DataTable, ByVal filter As String)

    End Function

    ''' <summary>
    ''' Sets the group's ALL box to whether boxes 0 to counter are all checked, changing it only
    ''' when it differs. Its Click handler is detached during the change and reattached after, so
    ''' the update does not act as a user click on the ALL box. For example, with all 19 level boxes
    ''' checked, the level ALL box becomes checked.
    ''' </summary>
    Private Sub all_check_check(ByVal source() As CheckBox_EX, ByVal counter As Integer, ByVal target As GroupBox_EX)
        Dim checkcheck As Boolean = True


        ' Once an unchecked box is found, the remaining boxes are still visited but no longer
        ' tested.
        For i As Integer = 0 To counter
            If checkcheck Then
                If Not source(i).Checked Then
                    checkcheck = False

                End If
            End If
        Next
        With target

            If checkcheck Then
                If Not .CheckBox_ALL.Checked Then
                    RemoveHandler .CheckBox_ALL.Click, AddressOf .CheckBox_ALL_Click
                    .CheckBox_ALL.Checked = True
                    .CheckBox_ALL.Refresh()
                    AddHandler .CheckBox_ALL.Click, AddressOf .CheckBox_ALL_Click
                End If
            Else
                If .CheckBox_ALL.Checked Then
                    RemoveHandler .CheckBox_ALL.Click, AddressOf .CheckBox_ALL_Click
                    .CheckBox_ALL.Checked = False
                    .CheckBox_ALL.Refresh()
                    AddHandler .CheckBox_ALL.Click, AddressOf .CheckBox_ALL_Click
                End If
            End If
        End With


    End Sub


    ''' <summary>
    ''' One loop over 0 to 18 covers arrays of different lengths, with each If bounding its array: 2
    ''' SP/DP boxes, 19 levels, 5 charts, 18 versions, 17 ranks, 5 combos and 3 radios. AddHandler
    ''' does not check for an existing subscription, so calling this twice makes each event run its
    ''' handler twice; Remobe_Filter_Function detaches them again.
    ''' </summary>
    Public Sub Set_Filter_Function()
        For i As Integer = 0 To 18
            If i < 2 Then
                AddHandler CheckBox_SPDP(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If
            If i < 19 Then
                AddHandler CheckBox_Level(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If

            If i < 5 Then
                AddHandler CheckBox_Fumen(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If

            If i < 18 Then
                AddHandler CheckBox_Version(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If
            If i < 17 Then
                AddHandler CheckBox_ClearLank(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If
            If i < 5 Then
                AddHandler CheckBox_FullCombo(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If

            If i < 3 Then
                AddHandler RadioButton_Sort(i).CheckedChanged, AddressOf set_Filter_For_RadioButton

            End If
        Next

        AddHandler CheckBox_Score.CheckedChanged, AddressOf Set_Filter_Sub
        AddHandler FlowLayoutPanel_Score1.TextBox.TextChanged, AddressOf Test_Score
        AddHandler FlowLayoutPanel_Score2.TextBox.TextChanged, AddressOf Test_Score

        AddHandler Button_Preset.Click, AddressOf Save_Preset

        AddHandler ComboBox_Preset.SelectedIndexChanged, AddressOf Load_Preset
    End Sub
    ''' <summary>
    ''' Detaches exactly the handlers Set_Filter_Function attaches, so Set_Filter_Control(True) can
    ''' reset the controls without refiltering after each box.
    ''' </summary>
    Public Sub Remobe_Filter_Function()
        For i As Integer = 0 To 18
            If i < 2 Then
                RemoveHandler CheckBox_SPDP(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If
            If i < 19 Then
                RemoveHandler CheckBox_Level(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If

            If i < 5 Then
                RemoveHandler CheckBox_Fumen(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If

            If i < 18 Then
                RemoveHandler CheckBox_Version(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If
            If i < 17 Then
                RemoveHandler CheckBox_ClearLank(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If
            If i < 5 Then
                RemoveHandler CheckBox_FullCombo(i).CheckedChanged, AddressOf Set_Filter_Sub
            End If
            If i < 3 Then
                RemoveHandler RadioButton_Sort(i).CheckedChanged, AddressOf set_Filter_For_RadioButton
            End If
        Next

        RemoveHandler CheckBox_Score.CheckedChanged, AddressOf Set_Filter_Sub
        RemoveHandler FlowLayoutPanel_Score1.TextBox.TextChanged, AddressOf Test_Score
        RemoveHandler FlowLayoutPanel_Score2.TextBox.TextChanged, AddressOf Test_Score

        RemoveHandler Button_Preset.Click, AddressOf Save_Preset

        RemoveHandler ComboBox_Preset.SelectedIndexChanged, AddressOf Load_Preset
    End Sub

    ''' <summary>
    ''' Handles both score text boxes, typed as MaskedTextBox here. Non-numeric text, such as an
    ''' empty box mid-edit, is ignored, so the panel's Score keeps its last numeric value and the
    ''' filter is unchanged.
    ''' </summary>
    Private Sub Test_Score(sender As Object, e As EventArgs)
        If IsNumeric(CType(sender, MaskedTextBox).Text) Then
            CType(sender.Parent, FlowLayoutPanel_Score).Score = CType(sender, MaskedTextBox).Text
            Set_Filter()
        End If
    End Sub


    Private Sub RadioButton_Sort_Check_Changed(sender As Object, e As EventArgs)
        CType(sender, RadioButton).ForeColor = If(CType(sender, RadioButton).Checked, Color.FromArgb(255, 0, 255, 0), Color.FromArgb(255, 175, 175, 175))


    End Sub

    ''' <summary>
    ''' Collapsing hides the filter list, moves the button to the right edge, narrows the panel to
    ''' 15 and shrinks the form by the list width. Expanding reverses this with layout suspended so
    ''' the form and panel resize in one pass. Panel_Visible tracks which state applies.
    ''' </summary>
    Private Sub Button_Right_Panel_Close(sender As Object, e As EventArgs) Handles Button_Panel_Right_Close.Click
        If Panel_Visible Then
            FlowLayoutPanel_Right.Visible = False
            Button_Panel_Right_Close.Text = ">"
            Button_Panel_Right_Close.Dock = DockStyle.Right
            Panel_Visible = Not Panel_Visible
            Panel_Right.Width = 15
            Me.Width = Me.Width - FlowLayoutPanel_Right.Width
        Else
            Me.SuspendLayout()
            Me.Width = Me.Width + FlowLayoutPanel_Right.Width

            Panel_Right.Width = 250
            Button_Panel_Right_Close.Text = "<"
            Button_Panel_Right_Close.Dock = DockStyle.Left
            FlowLayoutPanel_Right.Visible = True
            Panel_Visible = Not Panel_Visible


            Me.ResumeLayout()
        End If
    End Sub

    Public Sub Out_of_ForCous()
        Me.ActiveControl = Nothing

    End Sub


    ''' <summary>
    ''' Adds the combo text as a new preset name if it is not already listed, and writes DT_Filter
    ''' to filter_setting under that name with .ini. DT_Filter already holds the current controls
    ''' because Set_Filter saves into it after start-up. An empty name is added and saved as a file
    ''' named only .ini.
    ''' </summary>
    Public Sub Save_Preset(sender As Object, e As EventArgs)
        If ComboBox_Preset.Items.Contains(ComboBox_Preset.Text) Then
        Else
            ComboBox_Preset.Items.Add(ComboBox_Preset.Text)
        End If

        Dim file_pass As String = System.IO.Path.Combine(Application.StartupPath, "filter_setting", ComboBox_Preset.Text & ".ini")
        INI_DATA_SAVE(DT_Filter, file_pass)
    End Sub

    ''' <summary>
    ''' Loads the chosen preset into a new DT_Filter and copies it to the controls while flg_filter
    ''' is False, so each box change returns from Set_Filter at once. The single Set_Filter
    ''' afterwards applies the filter and, with flg_isLoading False, writes the controls back into
    ''' DT_Filter.
    ''' </summary>
    Public Sub Load_Preset(sender As Object, e As EventArgs)
        Dim file_pass As String = System.IO.Path.Combine(Application.StartupPath, "filter_setting", ComboBox_Preset.Text & ".ini")
        DT_Filter = New DataTable
        DT_Filter = INI_READ2(file_pass, DT_Filter)
        flg_filter = False

        Set_Filter_Control()

        flg_filter = True
        Set_Filter()
    End Sub


    ''' <summary>
    ''' Used for every grid assigned to fm2_dgv. The border table has no 譜面（データ用） column, so its 足
    ''' cells keep the default colours. In the update table that column holds the difficulty index
    ''' (0 to 4 for SP, 1 to 4 for DP), the same kind of value the main grid passes from 譜面.
    ''' </summary>
    Private Sub fm2_dgv_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles fm2_dgv.CellFormatting
        Dim dgv As DataGridView = CType(sender, DataGridView)
        If dgv.Columns(e.ColumnIndex).Name = "足" Then
            If Not dgv.Columns("譜面（データ用）") Is Nothing Then
                e.CellStyle.ForeColor = Fumen_Font_Color(dgv.Rows(e.RowIndex).Cells("譜面（データ用）").Value)
                e.CellStyle.SelectionForeColor = Fumen_Font_Color(dgv.Rows(e.RowIndex).Cells("譜面（データ用）").Value)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Starts the score scrape. It replaces fm2 with a window holding a hidden WebBrowser1, a
    ''' result grid bound to fm2_datatable and a status strip, then opens the single-play music data
    ''' page. From there WebBrowser1_DocumentCompleted runs LoginCheck until login succeeds, then
    ''' walks every single and double rival page for Target_ID, collecting improvements into
    ''' fm2_datatable.
    ''' </summary>
    Private Sub Score_Update()

        If Not IsNothing(fm2) Then fm2.Close() '更新内容表示フォームの初期化
        LoginSuccess = False

        fm2 = New Form2   '更新内容表示フォームの初期化

        WebBrowser1 = New WebBrowser
        With WebBrowser1
            .Dock = DockStyle.Fill
            .Visible = False
        End With

        fm2.Text = "更新結果"
        fm2.Controls.Add(WebBrowser1)
        fm2.Width = 657
        fm2_dgv = New DataGridView
        fm2.Controls.Add(fm2_dgv)
        fm2_ToolStripStatusLabel = New ToolStripStatusLabel
        fm2_StatusStrip = New StatusStrip()
        fm2_StatusStrip.Items.Add(fm2_ToolStripStatusLabel)
        fm2.Controls.Add(fm2_StatusStrip)
        fm2_StatusStrip.Dock = DockStyle.Bottom


        ' Same reflection step as in Set_DataGridView, applied to the result grid.
        Dim type As Type = GetType(DataGridView)
        Dim pi As System.Reflection.PropertyInfo = type.GetProperty(
            "DoubleBuffered",
            System.Reflection.BindingFlags.Instance Or
            System.Reflection.BindingFlags.NonPublic)
        pi.SetValue(fm2_dgv, True, Nothing)

        fm2_datatable = New DataTable()
        With fm2_datatable

            .Columns.Add("足", GetType(String))
            .Columns.Add("譜面", GetType(String))
            .Columns.Add("譜面（データ用）", GetType(Integer))
            .Columns.Add("曲名", GetType(String))
            .Columns.Add("更新前スコア", GetType(Integer))
            .Columns.Add("更新前ランク", GetType(Bitmap))
            .Columns.Add("更新前フルコン", GetType(Bitmap))
            .Columns.Add("→", GetType(String))
            .Columns.Add("更新後スコア", GetType(Integer))
            .Columns.Add("更新後ランク", GetType(Bitmap))
            .Columns.Add("更新後フルコン", GetType(Bitmap))
        End With

        With fm2_dgv
            .Dock = DockStyle.Fill
            .DataSource = fm2_datatable
            .DefaultCellStyle.BackColor = Color.Black
            .DefaultCellStyle.ForeColor = Color.White
            .DefaultCellStyle.Font = New Font("メイリオ", 12)

            .DefaultCellStyle.SelectionBackColor = Color.FromArgb(255, 50, 50, 50)

            .GridColor = Color.DarkSlateGray

            With .AdvancedCellBorderStyle
                .Top = DataGridViewAdvancedCellBorderStyle.None
                .Bottom = DataGridViewAdvancedCellBorderStyle.Single
                .Left = DataGridViewAdvancedCellBorderStyle.Single
                .Right = DataGridViewAdvancedCellBorderStyle.None
            End With
            .AllowUserToAddRows = False
            .RowHeadersVisible = False
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            .AllowUserToOrderColumns = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False
            .BackgroundColor = Color.FromArgb(255, 50, 50, 50)

            .Columns("譜面").Visible = False
            .Columns("譜面（データ用）").Visible = False
            .Columns("更新前スコア").HeaderText = "更新前"
            .Columns("更新前ランク").HeaderText = ""
            .Columns("更新前フルコン").HeaderText = ""
            .Columns("更新後スコア").HeaderText = "更新後"
            .Columns("更新後ランク").HeaderText = ""
            .Columns("更新後フルコン").HeaderText = ""
            .Columns("曲名").Resizable = DataGridViewTriState.True

            With .Columns("足")
                .Width = 50
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .HeaderCell.Style.WrapMode = DataGridViewTriState.False
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                .DefaultCellStyle.Font = New Font("メイリオ", 13)
            End With

            For Each col As DataGridViewColumn In .Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
            Next

            With .Columns("曲名")
                .DefaultCellStyle.Font = New Font("メイリオ", 11)
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

                .Width = 240
                .Resizable = DataGridViewTriState.True
            End With

            With .Columns("→")
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            End With

            With .Columns("更新前スコア")
                .Width = 95
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .DefaultCellStyle.Format = "#,0"
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End With

            With .Columns("更新後スコア")
                .Width = 95
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .DefaultCellStyle.Format = "#,0"
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End With

            With .Columns("更新前ランク")
                .HeaderText = ""
                .Width = 35

            End With

            With .Columns("更新後ランク")
                .HeaderText = ""
                .Width = 35

            End With

            With .Columns("更新前フルコン")
                .HeaderText = ""
                .Width = 22
            End With

            With .Columns("更新後フルコン")
                .HeaderText = ""
                .Width = 22
            End With

        End With
        fm2.Show()
        LoginSuccess = False
        WebBrowser1.Visible = True
        ' The user's own code is scraped; every rival-page URL built later embeds Target_ID.
        Target_ID = DDR_CODE(0)
        WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/playdata/music_data_single.html")
    End Sub

    ''' <summary>
    ''' Each finished page is either handled by LoginCheck, before login, or parsed if it is a rival
    ''' score page. Parsing reads the offset from the URL, lets Get_Score_Data merge the page into
    ''' DataTable_Score_Base_List(0), and opens the next offset. After the last single page, the
    ''' double pages start at offset 0; after the last double page, the list is saved and the main
    ''' grid and filters are rebuilt.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

        If LoginSuccess = False Then
            LoginCheck()
        Else

            WebBrowser1.Visible = False


            ' Only rival score pages are parsed. The offset is whatever remains of the URL after
            ' removing the fixed prefix, the single/double part and the fixed query tail ending in
            ' Target_ID; a page at offset=3 leaves "3", which is converted implicitly to Integer.
            If Regex.IsMatch(WebBrowser1.Url.ToString, "https://p.eagate.573.jp/game/ddr/ddra20/p/rival/rival_musicdata_.*", RegexOptions.IgnoreCase) Then
                'Score_Update()が呼ばれて、ログインに成功した状態でこのスコープに入る。
                'したがって、Offsetはrival_musicdata_(s/d)ingle.html?offset=???の???の部分である
                Dim offset As Integer = WebBrowser1.Url.ToString.Replace("https://p.eagate.573.jp/game/ddr/ddra20/p/rival/rival_musicdata_", "").Replace("single.html?offset=", "").Replace("double.html?offset=", "").Replace("&filter=0&filtertype=0&sorttype=0&rival_id=" & Target_ID, "")
                ' Read on the first page of each run: the paging box's div count minus 2 is the
                ' last offset. For example, 12 divs give Page_Count 10, offsets 0 to 10 and 11
                ' pages in the status text.
                If offset = 0 Then Page_Count = (WebBrowser1.Document.GetElementById("paging_box").GetElementsByTagName("div").Count - 2)

                Is_Single = Regex.IsMatch(WebBrowser1.Url.ToString, "single", RegexOptions.IgnoreCase)

                fm2_ToolStripStatusLabel.Text = If(Is_Single, "SP ", "DP ") & Page_Count + 1 & " ページ中 " & offset + 1 & "ページ目の確認完了"


                ' Must run before the navigation below, since that replaces the document it reads.
                Get_Score_Data(DataTable_Score_Base_List(0))


                If offset < Page_Count Then
                    'オフセットが最後でなかった場合次のオフセットのページに移動する
                    WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/rival/rival_musicdata_" & If(Is_Single, "single", "double") & ".html?offset=" & offset + 1 & "&filter=0&filtertype=0&sorttype=0&rival_id=" & Target_ID)

                Else
                    '最後のオフセっとに到達し内容を確定して表示する

                    If Is_Single Then
                        '最後までシングル譜面を見てきていた場合
                        WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/rival/rival_musicdata_double.html?offset=0&filter=0&filtertype=0&sorttype=0&rival_id=" & Target_ID)

                    Else
                        '最後までダブル譜面を見てきていた場合
                        Save_Score_Base_List(DataTable_Score_Base_List(0), Target_ID)
                        ' After saving, the flat list is rebuilt from the updated base table. The
                        ' handlers are detached so the full reset and the restore from DT_Filter
                        ' change the controls without refiltering, then reattached for a single
                        ' Set_Filter.
                        make_score_list()
                        DataGridView1.DataSource = DataTable_Score_List
                        Remobe_Filter_Function()
                        Set_Filter_Control(True)
                        Set_Filter_Control()
                        Set_Filter_Function()
                        Set_Filter()
                        Me.TopMost = True
                        Me.TopMost = False
                        fm2.TopMost = True
                        fm2.TopMost = False
                        MsgBox("処理が完了しました")
                        fm2_ToolStripStatusLabel.Text = "スコアデータの更新が完了しました"
                    End If
                End If
            End If
        End If

        If WebBrowser1.Url.ToString = "http://skillattack.com/sa4/dancer_profile.php?ddrcode=" & DDR_CODE(0) Then
            Dim ea As HtmlElementCollection = WebBrowser1.Document.GetElementsByTagName("input")
            For Each he As HtmlElement In ea
                If he.GetAttribute("name") = "password" Then
                    he.InnerText = "YOUR_PASSWORD"
                End If
            Next
        End If


    End Sub

#Region "スコアデータの保存"
    ''' <summary>
    ''' Backs up the existing CSV under score\backup with a timestamp suffix, then rewrites it in
    ''' UTF-8 with one line per row. Each line holds ID, Name, then score, rank and combo for each
    ''' of the nine charts: 29 fields separated by a comma and a space, with no line break after the
    ''' last row. File.Copy throws if the CSV does not exist, and then nothing is written.
    ''' </summary>
    Private Sub Save_Score_Base_List(ByVal Source As DataTable, ByVal Target As String)


        Dim fumen_list() As String = {"bSP", "BSP", "DSP", "ESP", "CSP", "BDP", "DDP", "EDP", "CDP"}
        System.IO.File.Copy(System.IO.Path.Combine(Application.StartupPath, "score", Target & ".csv"), System.IO.Path.Combine(Application.StartupPath, "score", "backup", Target & "_" & Format(DateTime.Now, "yyyyMMddHHmmss") & ".csv"))
        Dim encode As System.Text.Encoding = System.Text.Encoding.GetEncoding("UTF-8")
        Dim sw As New System.IO.StreamWriter(System.IO.Path.Combine(Application.StartupPath, "score", Target & ".csv"), False, encode)
        For i As Integer = 0 To Source.Rows.Count - 1
            Dim rw As DataRow = Source.Rows(i)
            Dim new_line As String = rw("ID")
            new_line = new_line & ", " & rw("Name")

            For j As Integer = 0 To 8
                new_line = new_line & ", " & rw(fumen_list(j) & "_Score")
                new_line = new_line & ", " & rw(fumen_list(j) & "_Rank")
                new_line = new_line & ", " & rw(fumen_list(j) & "_Full")
            Next

            If i < Source.Rows.Count - 1 Then
                new_line = new_line & vbCrLf
            End If

            sw.Write(new_line)

        Next

        sw.Close()

    End Sub
#End Region

#Region "ログインチェック"

    ''' <summary>
    ''' Drives login by URL. The not-logged-in error page redirects to the login page. On the login
    ''' page with the portal title, the browser is shown and the ID and password fields are filled
    ''' from settings for the user to submit. Once the title matches the Like pattern, or the
    ''' play-data index or the single music data page loads, LoginSuccess is set and the first
    ''' single rival page opened. LoginSuccess is set before Navigate so that page's
    ''' DocumentCompleted goes to the parsing branch.
    ''' </summary>
    Private Sub LoginCheck()

        Dim url As String = WebBrowser1.Url.ToString
        If url = "https://p.eagate.573.jp/game/ddr/ddra20/p/error/index.html?err=3&___REDIRECT=0" _
            OrElse url = "https://p.eagate.573.jp/game/ddr/ddra20/p/error/index.html?err=3" Then
            WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/login.html")

        ElseIf url = "https://p.eagate.573.jp/game/ddr/ddra20/p/login.html" Then
            Dim title As String = WebBrowser1.DocumentTitle
            If title = "e-amusement" Then
                WebBrowser1.Visible = True
                '確認
                Dim myID As String = INI_DATA_READ(DT_Setting, "ACCOUNT_DATA", "ID", "")
                Dim myPass As String = INI_DATA_READ(DT_Setting, "ACCOUNT_DATA", "PASS", "")

                Dim el As HtmlElementCollection = WebBrowser1.Document.All
                el.GetElementsByName("nm_login_id")(0).SetAttribute("value", myID)
                el.GetElementsByName("nm_paswords")(0).SetAttribute("value", myPass)
            ElseIf WebBrowser1.DocumentTitle Like "DanceDanceRevolution*" Then
                WebBrowser1.Visible = True
                If myID_Get Then
                    WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/playdata/index.html")
                Else
                    LoginSuccess = True
                    WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/rival/rival_musicdata_single.html?offset=0&filter=0&filtertype=0&sorttype=0&rival_id=" & Target_ID)
                End If
            End If

        ElseIf url = "https://p.eagate.573.jp/game/ddr/ddra20/p/playdata/index.html" Then
            LoginSuccess = True
            WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/rival/rival_musicdata_single.html?offset=0&filter=0&filtertype=0&sorttype=0&rival_id=" & Target_ID)
        ElseIf url = "https://p.eagate.573.jp/game/ddr/ddra20/p/playdata/music_data_single.html" Then
            If myID_Get Then
                WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/playdata/index.html")
            Else
                LoginSuccess = True
                WebBrowser1.Navigate("https://p.eagate.573.jp/game/ddr/ddra20/p/rival/rival_musicdata_single.html?offset=0&filter=0&filtertype=0&sorttype=0&rival_id=" & Target_ID)
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Merges one score page into target. Row 0 of data_tbl is skipped as the header. Each song is
    ''' identified by the last 32 characters of its first image's src and is skipped when target has
    ''' no row with that ID. For each chart column, the score, rank image and combo image are read;
    ''' if the score or combo code improved, the old and new values are added to fm2_datatable and
    ''' the row in target is overwritten, rank included.
    ''' </summary>
    Private Sub Get_Score_Data(ByVal target As DataTable)
        Dim el As HtmlElementCollection = WebBrowser1.Document.GetElementById("data_tbl").GetElementsByTagName("tr")

        ' Element 0 is an empty slot so that index ii lines up with td(ii): td(0) is the song cell
        ' and td(1) onward are the chart cells.
        Dim Fumen_listSP() As String = {"", "bSP", "BSP", "DSP", "ESP", "CSP"}
        Dim Fumen_listDP() As String = {"", "BDP", "DDP", "EDP", "CDP"}
        '譜面の種類のリストを用意しておく

        Dim Fumen_list() As String

        '曲名でリストから探す

        '曲名があったことだけを確認できればいい
        For i As Integer = 1 To el.Count - 1
            '以下は一曲づつの処理
            '一曲づつの処理なので、滅多なことが無い限り一個ずつしか
            'selectされないように工夫されたつくり
            Dim id_str As String = Strings.Right(
            el(i).GetElementsByTagName("td")(0).GetElementsByTagName("img")(0).GetAttribute("src"), 32)

            If target.Select("ID= '" & id_str & "'").Count > 0 Then
                Dim music_name As String = el(i).GetElementsByTagName("td")(0).InnerText
                '取得対象譜面の種類ごとの処理

                '譜面の種類のシングルかダブルかを確認し、チェック対象のリストを変える

                '```````在　籍　確　認````````

                If Is_Single Then

                    Fumen_list = Fumen_listSP

                Else

                    Fumen_list = Fumen_listDP

                End If

                '譜面の種類でリストまわし
                For ii As Integer = 1 To Fumen_list.Count - 1

                    ' A score cell reading "-" marks an unplayed chart, which is skipped.
                    If el(i).GetElementsByTagName("td")(ii).GetElementsByTagName("div")(1).InnerText <> "-" Then
                        '取得対象譜面の処理

                        Dim score_old As Integer = target.Select("ID= '" & id_str & "'")(0).Item(Fumen_list(ii) & "_Score")
                        Dim rank_old As Integer = target.Select("ID= '" & id_str & "'")(0).Item(Fumen_list(ii) & "_Rank")
                        Dim full_old As Integer = target.Select("ID= '" & id_str & "'")(0).Item(Fumen_list(ii) & "_Full")

                        Dim score_new As Integer = el(i).GetElementsByTagName("td")(ii).GetElementsByTagName("div")(1).InnerText
                        Dim rank_new As Integer = GetRank(el(i).GetElementsByTagName("td")(ii).GetElementsByTagName("div")(0).GetElementsByTagName("img")(0).OuterHtml)
                        Dim full_new As Integer = GetFull(el(i).GetElementsByTagName("td")(ii).GetElementsByTagName("div")(0).GetElementsByTagName("img")(1).OuterHtml)

                        ' Either improvement is enough, but a rank change alone with the same
                        ' score and combo is not recorded. For example, old 950000 with code 3 and
                        ' new 950000 with code 4 adds a row and updates all three values.
                        If score_old < score_new Or full_old < full_new Then
                            Dim Level As String = DataTable_Fumen_List.Select("ID= '" & id_str & "'")(0).Item("Level_" & Fumen_list(ii)) & If(Is_Single = True, "' ", "''")
                            ' The difficulty column gets ii - 1 for SP (0 to 4) and ii for DP (1
                            ' to 4), matching the main list's 譜面 values.
                            fm2_datatable.Rows.Add(Level, Fumen_list(ii), If(Is_Single = True, ii - 1, ii), music_name, score_old, img_rank(rank_old), img_full(full_old), "→", score_new, img_rank(rank_new), img_full(full_new))

                            target.Select("ID= '" & id_str & "'")(0).Item(Fumen_list(ii) & "_Score") = el(i).GetElementsByTagName("td")(ii).GetElementsByTagName("div")(1).InnerText
                            target.Select("ID= '" & id_str & "'")(0).Item(Fumen_list(ii) & "_Rank") = GetRank(el(i).GetElementsByTagName("td")(ii).GetElementsByTagName("div")(0).GetElementsByTagName("img")(0).OuterHtml)
                            target.Select("ID= '" & id_str & "'")(0).Item(Fumen_list(ii) & "_Full") = GetFull(el(i).GetElementsByTagName("td")(ii).GetElementsByTagName("div")(0).GetElementsByTagName("img")(1).OuterHtml)


                        End If
                    End If

                Next

            End If
        Next

    End Sub

    ''' <summary>
    ''' Computes each row's Skill, marks the 30 highest in スキル対象, stores their sum in SkillPoint and
    ''' derives border_score. It expects at least 30 rows; with fewer, the indexing into target_row
    ''' fails. Each make_score_list call builds fresh rows with スキル対象 False before this runs.
    ''' </summary>
    Private Sub Skill_Attack()
        For Each Row As DataRow In DataTable_Score_List.Rows
            If Row("スコア") < 900000 Then
                Row("Skill") = 0
            Else
                ' Skill is ((score - 900000) / 50000 + 1) × level, truncated to hundredths. For
                ' example, score 975000 on level 15 gives (1.5 + 1) × 15 = 37.5, stored as 37.50.
                ' Scores below 900000 get 0.
                Row("Skill") = Int(((Row("スコア") - 900000) / 50000 + 1) * 100 * Row("足（データ用）")) / 100

            End If
        Next

        Dim SkillPoint_return As Double
        ' Every Skill is at least 0, so this selects all rows, ordered highest first.
        Dim target_row() As DataRow = DataTable_Score_List.Select("Skill>= '0'", "Skill DESC")

        For i As Integer = 0 To 29
            SkillPoint_return += target_row(i)("Skill")
            target_row(i)("スキル対象") = True
        Next

        SkillPoint = SkillPoint_return

        ' The 30th value is the one a new result must beat. For level L, the needed score solves
        ' skill = border, is rounded down to a multiple of 10 and then raised by 10. With border
        ' 30.00 at level 15, 30/15 = 2 gives 950000, so border_score holds 950010; at level 1 the
        ' result, 2350010, lies above the 1000000 maximum.
        Dim border As Double = target_row(29)("Skill")

        For i As Integer = 0 To 18
            border_score(i) = CLng(Int((((border / (i + 1)) - 1) * 50000 + 900000) / 10) * 10 + 10)

        Next


    End Sub

    ''' <summary>
    ''' Opens a new fm2 listing border_score for levels 1 to 19. The values come from the last
    ''' Skill_Attack run, which make_score_list performs. Any previous fm2_dgv is disposed first.
    ''' </summary>
    Private Sub show_skill_border()
        If Not fm2_dgv Is Nothing Then fm2_dgv.Dispose()

        fm2 = New Form2
        fm2_dgv = New DataGridView

        fm2.Controls.Add(fm2_dgv)

        With fm2_dgv
            .Columns.Add("足", "足")
            .Columns.Add("ボーダー", "ボーダー")

            .Dock = DockStyle.Fill
            .DefaultCellStyle.BackColor = Color.FromArgb(255, 0, 0, 50)
            .DefaultCellStyle.ForeColor = Color.White
            .DefaultCellStyle.Font = New Font("メイリオ", 12)

            .DefaultCellStyle.SelectionBackColor = Color.FromArgb(255, 50, 50, 100)

            .GridColor = Color.DarkSlateGray

            With .AdvancedCellBorderStyle
                .Top = DataGridViewAdvancedCellBorderStyle.None
                .Bottom = DataGridViewAdvancedCellBorderStyle.Single
                .Left = DataGridViewAdvancedCellBorderStyle.Single
                .Right = DataGridViewAdvancedCellBorderStyle.None
            End With
            .AllowUserToAddRows = False
            .RowHeadersVisible = False
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            .AllowUserToOrderColumns = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False
            .BackgroundColor = Color.FromArgb(255, 50, 50, 50)

            .Columns("足").Width = 50
            .Columns("ボーダー").DefaultCellStyle.Format = "#,0"
            .Columns("足").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

            For Each col As DataGridViewColumn In .Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End With

        fm2.Width = 168
        fm2.Height = 460
        fm2.MaximizeBox = False
        fm2.MinimizeBox = False
        fm2.SizeGripStyle = SizeGripStyle.Hide

        fm2.Text = "Skill ボーダーライン"

        For i As Integer = 0 To 18
            fm2_dgv.Rows.Add(i + 1, border_score(i))
        Next

        fm2.Show()

    End Sub

#Region "リザルトを認識し数値に変換する"
    ''' <summary>
    ''' Maps a rank image tag to codes 16 (best) down to 0 (no play). A tag matching none of the
    ''' constants ends the Function without Return, so it yields Integer's default 0, the same as no
    ''' play.
    ''' </summary>
    Private Function GetRank(ByVal Source As String) As Integer
        Select Case Source
            Case rank_aaa
                Return 16
            Case rank_aap
                Return 15
            Case rank_aa
                Return 14
            Case rank_aam
                Return 13
            Case rank_ap
                Return 12
            Case rank_a
                Return 11
            Case rank_am
                Return 10
            Case rank_bp
                Return 9
            Case rank_b
                Return 8
            Case rank_bm
                Return 7
            Case rank_cp
                Return 6
            Case rank_c
                Return 5
            Case rank_cm
                Return 4
            Case rank_dp
                Return 3
            Case rank_d
                Return 2
            Case rank_e
                Return 1
            Case rank_n
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Maps a combo image tag to 6, 5, 4, 3 or 0. An unmatched tag also falls through to 0 and is
    ''' counted as no combo.
    ''' </summary>
    Private Function GetFull(ByVal Source As String) As Integer
        Select Case Source
            Case combo_mar
                Return 6
            Case combo_per
                Return 5
            Case combo_gre
                Return 4
            Case combo_goo
                Return 3
            Case combo_non
                Return 0
        End Select
    End Function
#End Region

End Class
