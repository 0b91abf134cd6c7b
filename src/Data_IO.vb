' Creates default INI files next to the executable, reads the player's and rivals' DDR codes and
' dancer names into shared arrays, and makes sure each code has a score CSV in the score folder.
' ClsIni wraps the Windows profile API and escapes ;#=: on write and removes those escapes on
' read. A second, separate path parses an INI file into a DataTable of Section, Name and Value
' rows. INI_READ2 builds the table, INI_DATA_READ and INI_DATA_UPDATE look up or change one row,
' and INI_DATA_SAVE writes the rows back in table order. DDR_CODE and DancerName stay empty until
' INI_Road_USER_INFO fills them.
Imports System.ComponentModel.DefaultValueAttribute
Imports System.Windows.Forms
Imports System.IO

Module Data_IO

#Region "変数宣言"
    '変数宣言

    Public INI_SPDP(2) As Integer
    Public INI_LEVEL(20) As Integer
    Public INI_FUMEN(6) As Integer
    Public INI_VER(18) As Integer
    Public INI_RANK(18) As Integer
    Public INI_FULL(6) As Integer
    Public INI_SCORE(3) As Integer
    Public INI_SORT(1) As Integer

    ''' <summary>
    ''' INI_Road_USER_INFO fills indices 0 to 10 of DDR_CODE and DancerName in parallel: index 0 is
    ''' the player and 1 to 10 are the rivals.
    ''' </summary>
    Public DDR_CODE(11) As String
    Public DancerName(11) As String

#End Region

#Region "FILTER設定ファイル関連"

    ''' <summary>
    ''' Writes a full set of defaults only when デフォルト.ini is missing. An existing file is left
    ''' untouched, and nothing is read back here.
    ''' </summary>
    Public Sub INI_Road_FILTER_SETTING()

        '/////////////////////////////////////////////////////////////////////////////////////////////
        Dim ExePath = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        Dim ini As New ClsIni(ExePath & "\filter_setting\デフォルト.ini")

        If System.IO.File.Exists(System.IO.Path.Combine(ExePath, "filter_setting", "デフォルト.ini")) = False Then
            ' Each key gets "1". Every numbered group also gets an ALL key, so there are 19 LEVEL
            ' keys, 18 VER, 17 RANK and 5 each for FUMEN and FULL. SPDP has only keys 0 and 1.
            For I = 0 To 1
                ini.WriteProfileString("SPDP", I, "1")
            Next

            For I = 0 To 18
                ini.WriteProfileString("LEVEL", I, "1")
            Next
            ini.WriteProfileString("LEVEL", "ALL", "1")

            For I = 0 To 4
                ini.WriteProfileString("FUMEN", I, "1")
            Next
            ini.WriteProfileString("FUMEN", "ALL", "1")

            For I = 0 To 17
                ini.WriteProfileString("VER", I, "1")
            Next
            ini.WriteProfileString("VER", "ALL", "1")

            For I = 0 To 16
                ini.WriteProfileString("RANK", I, "1")
            Next
            ini.WriteProfileString("RANK", "ALL", "1")

            For I = 0 To 4
                ini.WriteProfileString("FULL", I, "1")
            Next
            ini.WriteProfileString("FULL", "ALL", "1")

            ' The score range defaults to 0 through 1000000, and SORT defaults to 2.
            ini.WriteProfileString("SCORE", "0", "1")
            ini.WriteProfileString("SCORE", "MAX", "1000000")
            ini.WriteProfileString("SCORE", "MIN", "0")

            ini.WriteProfileString("SORT", "SORT", "2")

        End If


    End Sub

#End Region

#Region "ユーザー情報ファイル読込"


    ''' <summary>
    ''' Creates settei.ini with empty entries if it is missing, then loads the codes and names. It
    ''' asks for the player's code when none is stored, and copies _default.csv for each code that
    ''' lacks its own sheet.
    ''' </summary>
    Sub INI_Road_USER_INFO()

        Dim ExePath = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        Dim ini As New ClsIni(ExePath & "\settei.ini")

        If System.IO.File.Exists(System.IO.Path.Combine(ExePath, "settei.ini")) = False Then

            ini.WriteProfileString("DDR-CODE", "MyCode", "")
            ini.WriteProfileString("DancerName", "MyName", "")

            For I = 1 To 10
                ini.WriteProfileString("DDR-CODE", "Rival" & I, "")
                ini.WriteProfileString("DancerName", "Rival" & I, "")
            Next
            ini.WriteProfileString("ACCOUNT_DATA", "ID", "")
            ini.WriteProfileString("ACCOUNT_DATA", "PASS", "")
            ini.WriteProfileString("ACCOUNT_DATA", "SkillAttack", "")
            ini.WriteProfileString("FILTER", "filename", "デフォルト.ini")

        End If

        ' The key is written as MyCode but read as MyCODE. The profile API matches key names
        ' without regard to case, so both refer to the same entry.
        DDR_CODE(0) = ini.GetProfileString("DDR-CODE", "MyCODE", "")
        DancerName(0) = ini.GetProfileString("DancerName", "MyName", "")

        If DDR_CODE(0) = "" Then
            ' An empty answer, including Cancel, passes Check_DDR_CODE. In that case an empty code
            ' is written back and index 0 stays empty, so the next call prompts again.
            Dim str = InputBox("自分のDDRコードをハイフン無し入力してください")
            If Check_DDR_CODE(str) = True Then
                ini.WriteProfileString("DDR-CODE", "MyCode", str)
                DDR_CODE(0) = str
            End If
        End If

        For I = 1 To 10
            DDR_CODE(I) = ini.GetProfileString("DDR-CODE", "Rival" & I, "")
            DancerName(I) = ini.GetProfileString("DancerName", "Rival" & I, "")
        Next

        ' Index 0 is the player and 1 to 10 are the rivals. Each missing score sheet is copied.
        ' File.Copy without overwrite throws if the target already exists.
        For I = 0 To 10
            If Not (DDR_CODE(I) = "") Then
                If System.IO.File.Exists(System.IO.Path.Combine(ExePath, "score", DDR_CODE(I) & ".csv")) Then
                Else
                    MsgBox("該当IDのスコアリストが見つかりません。" & vbNewLine & "デフォルトcsvファイルからのコピーを試みます。")
                    System.IO.File.Copy(System.IO.Path.Combine(ExePath, "score", "_default.csv"), System.IO.Path.Combine(ExePath, "score", DDR_CODE(I) & ".csv"))
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Accepts an entry of exactly 8 characters that IsNumeric accepts, or an empty string. For
    ''' example, "12345678" returns True at once, while "1234" opens another prompt.
    ''' </summary>
    Private Function Check_DDR_CODE(ByRef str As String)

        If ((str.Length = 8) And (IsNumeric(str))) Or (str.Length = 0) Then

            Return True

        Else
            ' Every rejected entry opens a new prompt, so this recursion goes one level deeper for
            ' each bad entry. The new entry replaces str, so the caller keeps the accepted one.
            str = InputBox("入力の書式が不正です。８桁の数字を入力してください。")
            Return Check_DDR_CODE(str)
        End If

    End Function

#End Region

#Region "ためしのコード"

    ''' <summary>
    ''' Writes three values containing INI special characters to TEST.INI and reads them back, to
    ''' show that the escaping in ClsIni round-trips them.
    ''' </summary>
    Sub Test()

        Dim ExePath = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        Dim ini As New ClsIni(ExePath & "\TEST.INI")

        ' TEST.INI をセット
        '　指定のINIファイルが存在しない場合、自動で新規作成される

        '書き込み
        ini.WriteProfileString("SECTION1", "DATA1", "test-data-1:aaa")
        ini.WriteProfileString("SECTION1", "DATA2", "test-data-2;bbb")
        ' SetEscape stores this value as TEST-DATA-1\=\:\;\#AAA, and ResetEscape turns it back
        ' into the original on read.
        ini.WriteProfileString("SECTION2", "DATA1", "TEST-DATA-1=:;#AAA")
        '　INIファイルの書式は、[SECTION][改行]DATA=VALUE

        Dim DATA As String

        '読み込み
        DATA = ini.GetProfileString("SECTION1", "DATA1", "default-data-1:aaa")
        Console.WriteLine("SECTION1:DATA1=" & DATA)
        'DATA = test-data-1:aaa

        DATA = ini.GetProfileString("SECTION1", "DATA2", "default-data-2;bbb")
        Console.WriteLine("SECTION1:DATA2=" & DATA)
        'DATA = test-data-2;bbb

        DATA = ini.GetProfileString("SECTION2", "DATA1", "default-DATA-1=:;#AAA")
        Console.WriteLine("SECTION2:DATA1=" & DATA)

        ' Waits for Enter so the console output stays visible.
        DATA = Console.ReadLine
    End Sub


    ''' <summary>
    ''' The table passed in must not already have Section, Name or Value columns, because adding a
    ''' duplicate column throws. If the file is missing, an empty file is created and the table
    ''' comes back with columns but no rows.
    ''' </summary>
    Public Function INI_READ2(filepath As String, ByVal dt As DataTable)

        'DataTable作成
        dt.Columns.Add("Section", GetType(String))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Value", GetType(String))

        Dim Section_name As String
        If System.IO.File.Exists(filepath) = False Then
            INI_CREATE_NEW_FILE(filepath)
            Return dt

        Else
            Dim sr As New System.IO.StreamReader(filepath)

            While Not sr.EndOfStream
                Dim Line As String = sr.ReadLine

                ' A line that starts with [ and ends with ] names the section for the rows that
                ' follow. Every bracket is removed from it, not just the outer pair.
                If Line Like "[[]*]" Then
                    Section_name = Line.Replace("[", "").Replace("]", "")
                Else
                    ' Lines without = are skipped. Key lines that appear before any section header
                    ' are stored with an unset Section.
                    If Line Like "*=*" Then
                        ' The split happens at the first =. For example, with "SORT=2", InStr
                        ' gives 5, Left takes "SORT" and Mid from position 6 takes "2", so any
                        ' later = stays part of the value. Values are taken raw, so escapes added
                        ' by ClsIni remain in them.
                        Dim Name As String = Left(Line, InStr(Line, "=") - 1)
                        Dim Value As String = Mid(Line, Name.Length + 2)
                        dt.Rows.Add(Section_name, Name, Value)

                    End If
                End If

            End While

            sr.Close()

            '=============================================
            Return dt

        End If


    End Function

    ''' <summary>
    ''' Opening the writer with append set to False creates the file, or empties an existing one.
    ''' Closing it at once leaves it with no content.
    ''' </summary>
    Public Function INI_CREATE_NEW_FILE(filepath As String)

        '新規空白ファイル生成
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("UTF-8")
        Dim sw As New System.IO.StreamWriter(filepath, False, enc)

        sw.Close()
        '=============================================

    End Function


    ''' <summary>
    ''' The key must already exist as a row, since the first match from Select is indexed directly.
    ''' Single quotes are doubled so they stay inside the filter's string literals. An empty stored
    ''' value yields Default_Value.
    ''' </summary>
    Public Function INI_DATA_READ(DT As DataTable, Section As String, Name As String, Default_Value As String)

        Dim Value As String = DT.Select("(Section = '" & Replace(Section, "'", "''") & "')AND(Name = '" & Replace(Name, "'", "''") & "')")(0)("Value")

        If Not Value = "" Then
            Return Value
        End If
        Return Default_Value

    End Function

    ''' <summary>
    ''' Changes the first matching row in place. The file is only updated when INI_DATA_SAVE is
    ''' called with the same table.
    ''' </summary>
    Public Function INI_DATA_UPDATE(DT As DataTable, section As String, Name As String, Value As String)
        DT.Select("(Section = '" & Replace(section, "'", "''") & "')AND(Name = '" & Replace(Name, "'", "''") & "')")(0)("Value") = Value
    End Function

    ''' <summary>
    ''' The whole file is rewritten in row order. A header is written only when Section differs from
    ''' the previous row, so a section whose rows are not adjacent appears under more than one
    ''' header.
    ''' </summary>
    Public Function INI_DATA_SAVE(DT As DataTable, FilePath As String)
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("UTF-8")
        Using sw As New System.IO.StreamWriter(FilePath, False, enc)
            Dim temp_section As String = ""

            For I As Integer = 0 To DT.Rows.Count - 1
                If Not DT.Rows(I).Item("Section") = temp_section Then
                    temp_section = DT.Rows(I).Item("Section")
                    sw.Write("[" & temp_section & "]" & vbCrLf)
                End If

                sw.Write(DT.Rows(I).Item("Name") & "=" & DT.Rows(I).Item("Value"))

                ' Line breaks are written between lines only, so the file has no trailing newline.
                If I < DT.Rows.Count - 1 Then
                    sw.Write(vbCrLf)
                End If
            Next


        End Using
    End Function
#End Region

    ''' <summary>
    ''' Returns the full paths of all files in the folder and every subfolder.
    ''' </summary>
    Function Get_File_Names(FolderPath As String)
        Return System.IO.Directory.GetFiles(FolderPath, "*", System.IO.SearchOption.AllDirectories)
    End Function

    Public Class ClsIni

#Region "メンバー関数（Win API）"

        ''' <summary>
        ''' The A alias selects the ANSI entry point, so strings are converted to and from the
        ''' system code page.
        ''' </summary>
        Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (
          ByVal lpApplicationName As String,
          ByVal lpKeyName As String,
          ByVal lpDefault As String,
          ByVal lpReturnedString As System.Text.StringBuilder,
          ByVal nSize As UInt32,
          ByVal lpFileName As String) As UInt32

        ''' <summary>
        ''' Creates the file if it does not exist. It returns nonzero on success.
        ''' </summary>
        Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (
          ByVal lpAppName As String,
          ByVal lpKeyName As String,
          ByVal lpString As String,
          ByVal lpFileName As String) As Integer

#End Region

#Region "メンバー変数"

        ' INIファイル名
        Private strIniFileName As String = ""

#End Region

#Region "メンバー関数（公開）"

        ''' <summary>
        ''' コンストラクタ（初期化）
        ''' </summary>
        ''' <param name="strIniFile"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal strIniFile As String)
            ' INIファイル名をセット
            strIniFileName = strIniFile
        End Sub

        ''' <summary>
        '''読み込み処理
        ''' </summary>
        ''' <param name="strAppName"></param>
        ''' <param name="strKeyName"></param>
        ''' <param name="strDefault"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetProfileString(ByVal strAppName As String, ByVal strKeyName As String, ByVal strDefault As String) As String
            Try
                ' iniファイルから読み込む
                Dim strVal As New System.Text.StringBuilder(1024)
                ' The buffer holds 1024 characters and one is kept back, so values longer than
                ' 1023 characters come back cut short. The API returns the number of characters
                ' copied. A stored empty value gives 0, so strDefault is returned instead.
                ' Declare passes String arguments by reference and copies them back; the file name
                ' goes in parentheses as a copy, so that a name the copy-back can't keep whole (Mono
                ' sizes it by characters, not UTF-8 bytes) leaves strIniFileName as it is.
                Dim lngRst As Integer = GetPrivateProfileString(strAppName, strKeyName, strDefault, strVal, CType(strVal.Capacity - 1, UInt32), (strIniFileName))
                If lngRst > 0 Then
                    '読み込み成功。読み込んだ文字列のエスケープを解除して返す。
                    Return ResetEscape(strVal.ToString)
                Else
                    '読み込み失敗。デフォルト値を返す
                    Return strDefault
                End If
            Catch ex As Exception
                '読み込み失敗。デフォルト値を返す
                Return strDefault
            End Try
        End Function

        ''' <summary>
        ''' 書き込み処理
        ''' </summary>
        ''' <param name="strAppName"></param>
        ''' <param name="strKeyName"></param>
        ''' <param name="strSet"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function WriteProfileString(ByVal strAppName As String, ByVal strKeyName As String, ByVal strSet As String) As Boolean
            Try
                ' 書き込むデータをエスケープ変換
                Dim strData As String = SetEscape(strSet)
                ' iniファイルへ書き込む
                Dim lngRst As Integer = WritePrivateProfileString(strAppName, strKeyName, strData, (strIniFileName))
                ' WritePrivateProfileString returns zero on failure, so this result separates
                ' success from failure.
                If lngRst > 0 Then
                    ' 書き込み成功
                    Return True
                Else
                    ' 書き込み失敗
                    Return False
                End If
            Catch ex As Exception
                ' 書き込み失敗
                Return False
            End Try
        End Function

#End Region

#Region "メンバー関数（非公開）"

        ''' <summary>
        ''' エスケープ変換を行う処理
        ''' </summary>
        ''' <param name="strSet"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SetEscape(ByVal strSet As String) As String
            ' 変換対象文字列
            Dim strTarget = ";#=:"

            ' Each of the four characters ;#=: is prefixed with a backslash in turn. For example,
            ' "a=b" becomes "a\=b".
            Dim strData As String = strSet
            Try
                For ii As Integer = 0 To strTarget.Length - 1
                    ' 「移動元」を「\移動元」に置換する。
                    Dim strChar As String = strTarget.Substring(ii, 1)

                    ' 置き換え元/先の設定
                    strData = strData.Replace(strChar, "\" & strChar)
                Next
                Return strData
            Catch ex As Exception
                ' 失敗した場合、「""」を返す。
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' エスケープを解除する処理 
        ''' </summary>
        ''' <param name="strSet"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ResetEscape(ByVal strSet As String) As String
            ' 変換対象文字列
            Dim strTarget = ";#=:"

            ' Removes the backslash before each of ;#=:, undoing SetEscape. For example, "a\=b"
            ' becomes "a=b".
            Dim strData As String = strSet
            Try
                For ii As Integer = 0 To strTarget.Length - 1
                    ' 「\移動元」を「移動元」に置換する。
                    Dim strChar As String = strTarget.Substring(ii, 1)

                    '置き換え元/先の設定
                    strData = strData.Replace("\" & strChar, strChar)
                Next
                Return strData
            Catch ex As Exception
                ' 失敗した時は空白を返す。
                Return ""
            End Try
        End Function


#End Region

    End Class

End Module
