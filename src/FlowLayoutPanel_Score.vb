''' <summary>
''' Builds a left-to-right row of a caption label and a right-aligned masked text box that edits one
''' integer score, which is kept in the Score property. The constructor stores the initial score and
''' shows it in the box. When the box checks its text as an Integer, Set_ScoreData copies the parsed
''' text into Score. Invalid input instead shows an error dialog and cancels the validation.
''' </summary>
Public Class FlowLayoutPanel_Score
    Inherits FlowLayoutPanel

    Public Property Label_Left As Label
    Public Property TextBox As MaskedTextBox
    Public Property Score As Integer
    Public Property Label As Label

    Public Sub New(Tytle As String, ByVal _Score As Integer)
        FlowDirection = FlowDirection.LeftToRight
        Padding = New Padding(0, 0, 0, 0)
        Margin = New Padding(3, 2, 3, 2)
        BorderStyle = BorderStyle.None
        Height = 20
        AutoSize = True
        Anchor = AnchorStyles.Left

        'スコアをメンバー変数に保存
        Score = _Score

        'コントロールを生成
        Label_Left = New Label
        With Label_Left
            .Text = Tytle
            .AutoSize = True
            .Anchor = AnchorStyles.None
            .Margin = New Padding(0, 1, 0, 0)
        End With

        Me.Controls.Add(Label_Left)

        TextBox = New MaskedTextBox
        With TextBox
            AddHandler .TypeValidationCompleted, AddressOf Set_ScoreData
            ' Validating as Integer makes the box raise TypeValidationCompleted, which is how
            ' typed values reach Score.
            .ValidatingType = GetType(Integer)
            .Width = 65
            .Text = _Score
            .TextAlign = HorizontalAlignment.Right
            .Anchor = AnchorStyles.None
            .Margin = New Padding(0, 0, 0, 0)
        End With

        Controls.Add(TextBox)

        '点のラベル
        Label = New Label
        With Label
            .AutoSize = True
            .Text = "点"
            .Anchor = AnchorStyles.None
            .Margin = New Padding(3, 0, 0, 0)
            .Width = 30
        End With

    End Sub

    '入力された数値を取得し、不正な値ならエラーダイアログの表示
    Private Sub Set_ScoreData(sender As Object, e As System.Windows.Forms.TypeValidationEventArgs)
        If Not e.IsValidInput Then
            MessageBox.Show("数値を入力してください")
            ' Cancelling keeps focus in the box, so Score keeps its last valid value.
            e.Cancel = True

        Else
            Score = TextBox.Text

        End If
    End Sub

End Class
