''' <summary>
''' Groups controls in a group box whose fill-docked, top-down, wrapping flow panel receives them
''' through ItemAdd_InnerPanel. When the "ALL" checkbox is clicked, it copies its checked state to
''' every other CheckBox_EX in the panel. Form1.flg_filter is held False during that loop, and
''' Form1.Set_Filter is then called unless Form1.flg_isLoading is set. CheckBox_EX recolours itself
''' on each check change: green when checked, grey otherwise.
''' </summary>
Public Class GroupBox_EX
    Inherits GroupBox
    Public Property InnerPanel As FlowLayoutPanel
    Public WithEvents CheckBox_ALL As CheckBox_EX

    Public Sub New(tytle As String)
        AutoSize = False
        Text = tytle
        Padding = New Padding(0, 0, 0, 0)

        '内部コントロールを綺麗に並べるパネル
        InnerPanel = New FlowLayoutPanel()
        With InnerPanel
            .Dock = DockStyle.Fill
            .Margin = New Padding(0, 0, 0, 0)
            .Padding = New Padding(3, 0, 3, 3)
            .AutoSize = True
            .FlowDirection = FlowDirection.TopDown
            .WrapContents = True
            .BorderStyle = BorderStyle.None
            .BackColor = Color.FromKnownColor(KnownColor.Transparent)
        End With

        Controls.Add(InnerPanel)

        '全選択チェックボックス作成
        CheckBox_ALL = New CheckBox_EX
        CheckBox_ALL.Text = "ALL"
        CheckBox_ALL.Checked = True
    End Sub

    Public Sub ItemAdd_InnerPanel(control As Control)
        InnerPanel.Controls.Add(control)
    End Sub

    '全選択チェックボックス押下時の挙動
    Sub CheckBox_ALL_Click(sender As Object, e As EventArgs) Handles CheckBox_ALL.Click
        Form1.flg_filter = False
        For Each ctr As Control In InnerPanel.Controls
            ' Boxes are matched by their full type name, and the ALL box is skipped by its text.
            If (ctr.GetType.ToString = "DDR_Score_Manager_For_Windows.CheckBox_EX" AndAlso
                ctr.Text <> "ALL") Then
                CType(ctr, CheckBox).Checked = CheckBox_ALL.Checked
            End If
        Next
        Form1.flg_filter = True
        If Form1.flg_isLoading Then Exit Sub 'ローディング中は実行しない
        Call Form1.Set_Filter()

    End Sub
End Class

Public Class CheckBox_EX
    Inherits CheckBox

    Public Sub New()
        Margin = New Padding(3, 1, 0, 0)
        Width = 48
        Height = 20
        TabStop = False

        ' Running the handler once here gives a new, unchecked box its grey colour before any
        ' change.
        Call Me_ColorChange(New Object, New EventArgs)
    End Sub

    '色の変更が必要な箇所で実行
    Private Sub Me_ColorChange(sender As Object, e As EventArgs) Handles Me.CheckedChanged
        Form1.Out_of_ForCous()
        ' Checked gives opaque pure green (0,255,0), and unchecked gives grey (175,175,175).
        ForeColor = If(Checked, Color.FromArgb(&HFF, &H0, &HFF, &H0), Color.FromArgb(&HFF, &HAF, &HAF, &HAF))
    End Sub

End Class
