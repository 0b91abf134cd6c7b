' Reads two comma-space separated text files into DataTables: a fixed chart list from the program
' folder and a score file chosen by ID. Each loader first defines its columns, then reads records
' with a TextFieldParser and adds each field array as one row. Because of this, the field order in
' each file must match the order in which the columns are added. The Using blocks dispose the
' parser even when a row fails to load. The private quoting helpers build CSV-safe text: they test
' a field and, only if needed, escape it and wrap it in quotes.
Imports Microsoft.VisualBasic.FileIO

Module Fumen
    ' csvの譜面リストからリストを作る.
    Public Function Load_Fumen_List() As DataTable
        ' Twelve columns in this order: ID, Name, nine level values, then Ver. A record with more
        ' than twelve fields makes Rows.Add throw, and a shorter one leaves the trailing columns
        ' null. A non-numeric text in an Integer column also makes Rows.Add throw.
        Dim FumenList As New DataTable("Fumen_List")
        With FumenList
            .Columns.Add("ID", GetType(String))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("Level_bSP", GetType(Integer))
            .Columns.Add("Level_BSP", GetType(Integer))
            .Columns.Add("Level_DSP", GetType(Integer))
            .Columns.Add("Level_ESP", GetType(Integer))
            .Columns.Add("Level_CSP", GetType(Integer))
            .Columns.Add("Level_BDP", GetType(Integer))
            .Columns.Add("Level_DDP", GetType(Integer))
            .Columns.Add("Level_EDP", GetType(Integer))
            .Columns.Add("Level_CDP", GetType(Integer))
            .Columns.Add("Ver", GetType(Integer))
        End With

        ' The path is in the program's folder, whatever the working directory.
        ' Encoding.Default is the system ANSI code page, so the file must be saved in that
        ' encoding.
        Using fios As FileIO.TextFieldParser = New FileIO.TextFieldParser(System.IO.Path.Combine(Application.StartupPath, "fumen_list", "Fumen_List.csv"), System.Text.Encoding.Default)
            With fios
                .TextFieldType = FieldType.Delimited
                ' The delimiter is the two characters comma plus space. So "001, Song A, 5" splits
                ' into three fields, while "001,Song A" stays a single field.
                .SetDelimiters(", ")
                ' ダブルクォートの囲いを使わない.
                .HasFieldsEnclosedInQuotes = False
                ' With quote handling and trimming both off, quote characters and any extra spaces
                ' stay inside the field text.
                .TrimWhiteSpace = False

                While Not .EndOfData
                    Dim record = .ReadFields
                    ' The string array is passed as the row's value array, so field 1 goes to ID,
                    ' field 2 to Name, and so on, each converted to its column's type.
                    FumenList.Rows.Add(record)
                End While
            End With
        End Using

        Return FumenList
    End Function


    ' Targetのスコアリストを作る
    Public Function Load_Score_Base_List(Target_Index As Integer, Target_ID As String) As DataTable
        ' Twenty-nine columns: ID and Name, then a Score, Rank and Full triplet for each of the
        ' nine chart slots, in the same slot order as the level columns of the chart list.
        Dim ScoreList As New DataTable("Score_Base_List")
        With ScoreList
            .Columns.Add("ID", GetType(String))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("bSP_Score", GetType(Integer))
            .Columns.Add("bSP_Rank", GetType(Integer))
            .Columns.Add("bSP_Full", GetType(Integer))
            .Columns.Add("BSP_Score", GetType(Integer))
            .Columns.Add("BSP_Rank", GetType(Integer))
            .Columns.Add("BSP_Full", GetType(Integer))
            .Columns.Add("DSP_Score", GetType(Integer))
            .Columns.Add("DSP_Rank", GetType(Integer))
            .Columns.Add("DSP_Full", GetType(Integer))
            .Columns.Add("ESP_Score", GetType(Integer))
            .Columns.Add("ESP_Rank", GetType(Integer))
            .Columns.Add("ESP_Full", GetType(Integer))
            .Columns.Add("CSP_Score", GetType(Integer))
            .Columns.Add("CSP_Rank", GetType(Integer))
            .Columns.Add("CSP_Full", GetType(Integer))
            .Columns.Add("BDP_Score", GetType(Integer))
            .Columns.Add("BDP_Rank", GetType(Integer))
            .Columns.Add("BDP_Full", GetType(Integer))
            .Columns.Add("DDP_Score", GetType(Integer))
            .Columns.Add("DDP_Rank", GetType(Integer))
            .Columns.Add("DDP_Full", GetType(Integer))
            .Columns.Add("EDP_Score", GetType(Integer))
            .Columns.Add("EDP_Rank", GetType(Integer))
            .Columns.Add("EDP_Full", GetType(Integer))
            .Columns.Add("CDP_Score", GetType(Integer))
            .Columns.Add("CDP_Rank", GetType(Integer))
            .Columns.Add("CDP_Full", GetType(Integer))
        End With

        ' The file name is Target_ID as given, under score in the program's folder.
        Using fios As FileIO.TextFieldParser = New FileIO.TextFieldParser(System.IO.Path.Combine(Application.StartupPath, "score", Target_ID + ".csv"), System.Text.Encoding.Default)
            With fios
                .TextFieldType = FieldType.Delimited
                ' This uses the same comma-plus-space rule as the chart list, so a file that
                ' separates fields with bare commas loads each line as a single field.
                .SetDelimiters(", ")
                ' ダブルクォートの囲いを使わない.
                .HasFieldsEnclosedInQuotes = False
                .TrimWhiteSpace = False

                While Not .EndOfData
                    Dim record = .ReadFields
                    ' Fields 3 to 5 of each record fill bSP_Score, bSP_Rank and bSP_Full, and each
                    ' later group of three fills the next slot.
                    ScoreList.Rows.Add(record)
                End While
            End With
        End Using

        Return ScoreList
    End Function

    ' csv関連.
    ' 指定されたフィールドの内容をダブルクォートを必要ならばする
    Private Function EncloseDoubleQuotesIfNeed(ByVal [field] As String) As String
        ' The field comes back unchanged unless it contains a character that a CSV reader would
        ' otherwise misread.
        If NeedEncloseDoubleQuotes([field]) Then
            Return EncloseDoubleQuotes([field])
        Else
            Return [field]
        End If
    End Function

    ' 指定された文字列をダブルクォートで囲む
    Private Function EncloseDoubleQuotes(ByVal [field] As String) As String
        '「"」を「""」とする
        If [field].IndexOf(""""c) > -1 Then
            ' Each quote is doubled so that a reader takes it as literal text: a"b becomes a""b,
            ' and the return line then wraps it as "a""b".
            [field] = [field].Replace("""", """""")
        End If
        'フィールドを"で囲む
        Return """"c + [field] + """"c
    End Function

    ' ダブルクォートで囲む必要があるか調べる
    Private Function NeedEncloseDoubleQuotes(ByVal [field] As String) As Boolean
        ' True for any embedded quote, comma, CR or LF, or for a leading or trailing space or tab.
        ' So " 5" needs quotes and "5" does not. A Nothing field throws at the first IndexOf.
        Return [field].IndexOf(""""c) > -1 OrElse
            [field].IndexOf(","c) > -1 OrElse
            [field].IndexOf(ControlChars.Cr) > -1 OrElse
            [field].IndexOf(ControlChars.Lf) > -1 OrElse
            [field].StartsWith(" ") OrElse
            [field].StartsWith(ControlChars.Tab) OrElse
            [field].EndsWith(" ") OrElse
            [field].EndsWith(ControlChars.Tab)
    End Function

End Module
