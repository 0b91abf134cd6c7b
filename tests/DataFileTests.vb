Imports DDR_Score_Manager_For_Windows

' The shipped chart list and score sheet, and the settings-file helpers of Data_IO, as the
' program's start uses them. The shipped data is copied beside the test assembly, and the program
' reads it from its own folder.
Public Class DataFileTests

    <Fact>
    Public Sub ChartListAndDefaultSheetLoadFromTheShippedFiles()
        Using run As New ProgramRun()
            run.Run(GetType(DataFileTests), NameOf(LoadShippedFiles))
        End Using
    End Sub

    Public Shared Sub LoadShippedFiles()
        Dim charts As DataTable = Load_Fumen_List()
        Dim sheet As DataTable = Load_Score_Base_List(0, "_default")

        Assert.True(charts.Rows.Count >= 4)
        Assert.Equal(charts.Rows.Count, sheet.Rows.Count)
        Dim levels As Integer = 0
        For Each row As DataRow In charts.Rows
            Assert.Equal(32, CStr(row("ID")).Length)
            Assert.InRange(CInt(row("Ver")), 1, 18)
            For Each col As String In {"bSP", "BSP", "DSP", "ESP", "CSP", "BDP", "DDP", "EDP", "CDP"}
                If CInt(row("Level_" & col)) > 0 Then levels += 1
            Next
            Assert.Single(sheet.Select("ID = '" & CStr(row("ID")) & "'"))
        Next
        ' Skill_Attack reads the 30 best charts.
        Assert.True(levels >= 30)
        Assert.Equal(29, sheet.Columns.Count)
    End Sub

    <Fact>
    Public Sub IniTableReadsUpdatesAndSavesARoundTrip()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ini")
        Try
            ' A missing file is created empty, and only the bare columns come back.
            Dim empty As DataTable = INI_READ2(path, New DataTable)
            Assert.True(IO.File.Exists(path))
            Assert.Equal(0, empty.Rows.Count)
            Assert.Equal(3, empty.Columns.Count)

            IO.File.WriteAllText(path, "[SCORE]" & vbCrLf & "MAX=1000000" & vbCrLf & "MIN=" & vbCrLf & "[SORT]" & vbCrLf & "SORT=a=b")
            Dim dt As DataTable = INI_READ2(path, New DataTable)
            Assert.Equal("1000000", INI_DATA_READ(dt, "SCORE", "MAX", "0"))
            ' An empty value gives the default; a value keeps what follows the first "=".
            Assert.Equal("7", INI_DATA_READ(dt, "SCORE", "MIN", "7"))
            Assert.Equal("a=b", INI_DATA_READ(dt, "SORT", "SORT", ""))
            ' A missing row throws.
            Assert.ThrowsAny(Of Exception)(Sub() INI_DATA_READ(dt, "SCORE", "AVG", "0"))
            Assert.ThrowsAny(Of Exception)(Sub() INI_DATA_UPDATE(dt, "SCORE", "AVG", "0"))

            INI_DATA_UPDATE(dt, "SCORE", "MIN", "500")
            INI_DATA_SAVE(dt, path)
            Assert.Equal("[SCORE]" & vbCrLf & "MAX=1000000" & vbCrLf & "MIN=500" & vbCrLf & "[SORT]" & vbCrLf & "SORT=a=b", IO.File.ReadAllText(path))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    ' ClsIni runs in the program's folder, where the kernel32 stand-in lies beside the exe.
    <Fact>
    Public Sub ClsIniKeepsEscapedValuesAndFindsKeysRegardlessOfCase()
        Using run As New ProgramRun()
            run.Run(GetType(DataFileTests), NameOf(ClsIniRoundTrip))
        End Using
    End Sub

    Public Shared Sub ClsIniRoundTrip()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString(), "settei.ini")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Try
            ' ClsIni gets its paths with a backslash, as ExePath & "\settei.ini".
            Dim ini As New ClsIni(IO.Path.GetDirectoryName(path) & "\settei.ini")
            Assert.True(ini.WriteProfileString("DDR-CODE", "MyCode", "1234"))
            Assert.True(ini.WriteProfileString("SECTION2", "DATA1", "TEST-DATA-1=:;#AAA"))
            Assert.True(ini.WriteProfileString("DDR-CODE", "MyCode", "12345678"))

            Assert.Equal("TEST-DATA-1=:;#AAA", ini.GetProfileString("SECTION2", "DATA1", ""))
            Assert.Equal("12345678", ini.GetProfileString("ddr-code", "MyCODE", ""))
            Assert.Equal("none", ini.GetProfileString("DDR-CODE", "Rival1", "none"))
            Assert.Equal("[DDR-CODE]" & vbCrLf & "MyCode=12345678" & vbCrLf & "[SECTION2]" & vbCrLf & "DATA1=TEST-DATA-1\=\:\;\#AAA" & vbCrLf, IO.File.ReadAllText(path))
        Finally
            IO.Directory.Delete(IO.Path.GetDirectoryName(path), True)
        End Try
    End Sub

End Class
