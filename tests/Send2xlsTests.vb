' Starts build/send2xls.exe (built beside the Excel stand-in, see README) with mono, as a user
' does, on the display that xvfb-run gives.
Public Class Send2xlsTests
    Private Shared ReadOnly BuildDir As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../build"))
    ''' <summary>
    ''' Each test instance gets its own fresh temporary folder, so input files from different tests
    ''' never collide.
    ''' </summary>
    Private ReadOnly workDir As String = Directory.CreateTempSubdirectory("send2xls").FullName

    Shared Sub New()
        ' Without this provider, Encoding.GetEncoding("Shift_JIS") in WriteInput throws on .NET,
        ' which ships only a few encodings by default.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Private Function Start(ByVal folder As String, ByVal ParamArray args() As String) As Process
        Dim info As New ProcessStartInfo("mono") With {
            .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = Encoding.UTF8}
        ' ArgumentList passes each path as is, so names with Japanese characters or brackets need
        ' no quoting.
        info.ArgumentList.Add(Path.Combine(folder, "send2xls.exe"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        info.Environment("LANG") = "C.UTF-8"
        Return Process.Start(info)
    End Function

    ''' <summary>What the Excel stand-in printed for a run that ends by itself.</summary>
    Private Function Run(ByVal ParamArray args() As String) As String
        Dim p = Start(BuildDir, args)
        ' Reading to the end before waiting keeps the child from blocking on a full output pipe.
        Dim output = p.StandardOutput.ReadToEnd()
        Assert.True(p.WaitForExit(30000))
        Return output
    End Function

    Private Function WriteInput(ByVal name As String, ByVal text As String) As String
        Dim file = Path.Combine(workDir, name)
        ' Inputs are saved as Shift_JIS, so the expected Japanese cells show that send2xls decodes
        ' that encoding.
        IO.File.WriteAllText(file, text, Encoding.GetEncoding("Shift_JIS"))
        Return file
    End Function

    Private Shared Function Xdotool(ByVal args As String) As String
        ' xdotool's search --sync waits until a window appears, and timeout caps it at 20 seconds
        ' so a missing window fails the test instead of hanging it.
        Dim p = Process.Start(New ProcessStartInfo("timeout", "20 xdotool " & args) With {.RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd().Trim()
        p.WaitForExit()
        Return output
    End Function

    <Fact>
    Public Sub NoFileShowsMessageAndWaits()
        Dim p = Start(BuildDir)
        Try
            Assert.NotEqual("", Xdotool("search --sync --name ^send2xls$"))
            Assert.False(p.HasExited)
        Finally
            ' The process is killed even when an assertion fails; it must not have printed
            ' anything, because it made no Excel call.
            p.Kill()
        End Try
        Assert.Equal("", p.StandardOutput.ReadToEnd())
    End Sub

    <Fact>
    Public Sub MissingExcelShowsErrorAndStops()
        Dim folder = Path.Combine(workDir, "noexcel")
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(BuildDir, "send2xls.exe"), Path.Combine(folder, "send2xls.exe"))
        Dim p = Start(folder, WriteInput("a.csv", "a,b"))
        Try
            Assert.NotEqual("", Xdotool("search --sync --name ^send2xls$"))
            ' Clicks inside the first window titled OK, which dismisses the error so the program
            ' can exit.
            Xdotool("search --sync --name ^OK$ mousemove --window %1 5 5 click 1")
            Assert.True(p.WaitForExit(20000))
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
        Assert.Equal(0, p.ExitCode)
        Assert.Equal("", p.StandardOutput.ReadToEnd())
    End Sub

    <Fact>
    Public Sub OpensFileAsTextInNewWorkbook()
        ' The three trailing line breaks add no rows (Paste reports A1:B2), and the quoted name
        ' keeps its comma and quotes in one cell.
        Dim file = WriteInput("売上.csv", "コード,名前" & vbCrLf & "001,""山田,太郎""" & vbCrLf & vbCrLf & vbCrLf)
        Assert.Equal(String.Join(vbLf,
            "StatusBar = " & file & " を開いています",
            "Visible = True",
            "ScreenUpdating = False",
            "Workbooks.Add",
            "Name = 売上.csv",
            "NumberFormatLocal 1:1048576 = @",
            "Paste A1:B2",
            "1: [コード] [名前]",
            "2: [001] [""山田,太郎""]",
            "NumberFormatLocal 1:1048576 = G/標準",
            "NumberFormatLocal A1:B2 = @",
            "StatusBar = False",
            "ScreenUpdating = True") & vbLf, Run(file))
        ' A file name that Excel refuses as a sheet name is cut to 31 characters, with "_" for [ and ].
        Assert.Contains("Name = _締め_2026年12月度売上明細_営業第一部_東京支店.cs" & vbLf & "NumberFormatLocal 1:1048576 = @" & vbLf & "Paste A1:A1",
            Run(WriteInput("[締め]2026年12月度売上明細_営業第一部_東京支店.csv", "x")))
    End Sub

    <Fact>
    Public Sub SplitsOnTheDelimiterThatCountsMost()
        ' "a;b,c;" holds two semicolons and one comma, so semicolons split it; the line also ends
        ' with an empty cell, which Contains ignores.
        Assert.Contains("1: [a] [b,c]", Run(WriteInput("semicolon.csv", "a;b,c;")))
        Assert.Contains("1: [a] [b;c]", Run(WriteInput("colon.csv", "a:b;c:")))
        Assert.Contains("1: [a] [b:c]", Run(WriteInput("tab.txt", "a" & vbTab & "b:c" & vbTab)))
        ' A tie between comma and tab goes to comma, so the comma splits too.
        Assert.Contains("1: [a] [b] [c]", Run(WriteInput("tie.csv", "a,b" & vbTab & "c")))
        ' Semicolons inside double quotes, doubled quote included, are not counted.
        Assert.Contains("1: [""x;"""";y""] [z]", Run(WriteInput("quoted.csv", """x;"""";y"",z")))
        ' A double quote in the middle of a cell opens no quoted run, so the commas after it count.
        Assert.Contains("1: [a;5""b] [c] [d]", Run(WriteInput("inch.csv", "a;5""b,c,d")))
    End Sub

    <Fact>
    Public Sub SkipsArgumentThatIsNoFile()
        ' The first argument names no file, so it must be skipped, leaving one status line and one
        ' workbook, both for b.csv.
        Dim output = Run(Path.Combine(workDir, "missing.csv"), WriteInput("b.csv", "b"))
        Assert.StartsWith("StatusBar = " & Path.Combine(workDir, "b.csv") & " を開いています" & vbLf, output)
        Assert.Single(output.Split(vbLf), Function(line) line = "Workbooks.Add")
    End Sub
End Class
