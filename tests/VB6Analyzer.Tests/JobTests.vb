''' <summary>
''' Each job run through the built program, as a user starts it.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Runs the whole sample tree with "." as the folder. Four files are counted: Main.frm,
    ''' Main.frx, Globals.bas and CUser.cls. The .vbg and .vbp files show up as the single project
    ''' instead. The report is read back as UTF-16, because ReadReport uses Encoding.Unicode.
    ''' </summary>
    <Fact>
    Public Sub AnalysesFolderTreeToConsoleAndUtf16Report()
        Dim dir As String = MakeSampleTree()
        Dim run = RunAnalyzer(dir, ".", "/out:r.txt")

        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Parsing project 1/1", run.Output)
        Assert.Contains("Parsing file 4/4", run.Output)
        Dim report As String = ReadReport(Path.Combine(dir, "r.txt"))
        ' The check against zero fails both when the line is missing (-1) and when the report
        ' begins with it.
        Dim pos As Integer = report.IndexOf("Integrity checksum: ")
        Assert.True(pos > 0)
        ' Everything before the checksum line must be echoed to the console word for word, while
        ' the checksum itself stays in the file only.
        Assert.Contains(report.Substring(0, pos), run.Output)
        Assert.DoesNotContain("Integrity checksum", run.Output)
        ' "Binary files = 1" is the .frx. Sleep is counted even though its Declare runs onto a
        ' second line. The ProjectList line is the project name followed by its kind-prefixed
        ' files, and it is expected after Environment.NewLine rather than vbCrLf.
        For Each expected As String In {"Exe = 1" & vbCrLf & "  --> Total = 1 (1 groups)", "Binary files = 1", "Forms = 1",
                                        "VB.CommandButton = 1", "GetTickCount (kernel32) = 1", "Sleep (kernel32) = 1", "MultiUse = 1",
                                        "<ProjectList>" & Environment.NewLine & "App=F:Main;M:Globals;C:CUser"}
            Assert.Contains(expected, report)
        Next
    End Sub

    ''' <summary>
    ''' With no folder argument the working directory is scanned, and the report gets its default
    ''' name in that directory.
    ''' </summary>
    <Fact>
    Public Sub NoFolderScansWorkingDirectory()
        Dim dir As String = MakeSampleTree()
        Dim run = RunAnalyzer(dir)

        Assert.Contains("CUser.cls", run.Output)
        Assert.Contains("MultiUse = 1", ReadReport(Path.Combine(dir, "VB6Analyzer_Report.txt")))
    End Sub

    ''' <summary>
    ''' The /out path is taken relative to the working directory. The second run names a subfolder
    ''' that was never created, so only the failure message is expected.
    ''' </summary>
    <Fact>
    Public Sub OutWritesWhereItSaysOrReportsFailure()
        Dim dir As String = MakeSampleTree()
        Directory.CreateDirectory(Path.Combine(dir, "out"))

        RunAnalyzer(dir, "/out:out/R.txt")
        Assert.Contains("MultiUse = 1", ReadReport(Path.Combine(dir, "out", "R.txt")))
        Assert.Contains("UNABLE TO CREATE REPORT FILE", RunAnalyzer(dir, "/out:missing/r.txt").Output)
    End Sub

    ''' <summary>
    ''' /quiet removes both the progress lines and the echoed report, but the saved-file notice
    ''' still prints.
    ''' </summary>
    <Fact>
    Public Sub QuietHidesProgressAndReport()
        Dim dir As String = MakeSampleTree()
        Dim run = RunAnalyzer(dir, "/quiet")

        Assert.DoesNotContain("Parsing", run.Output)
        Assert.DoesNotContain("MultiUse", run.Output)
        Assert.Contains("Report saved to file", run.Output)
    End Sub

    <Fact>
    Public Sub EncodingReadsShiftJisByDefaultAndNamedOneWhenGiven()
        ' The test process needs the code-pages provider before it can call
        ' Encoding.GetEncoding("shift-jis") below.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Const code As String = "Set o = CreateObject(""日本.App"")" & vbLf
        Dim sjisDir As String = NewFolder(), utf8Dir As String = NewFolder()
        WriteVB(sjisDir, "M.bas", code, Encoding.GetEncoding("shift-jis"))
        WriteVB(utf8Dir, "M.bas", code)

        ' An unknown name only warns; the default Shift-JIS stays in use.
        Assert.Contains("Invalid encoding: nonsense", RunAnalyzer(sjisDir, "/enc:nonsense").Output)
        ' The CreateObject name survives intact only if the Shift-JIS bytes were decoded as
        ' Shift-JIS, even though the /enc value was rejected.
        Assert.Contains("日本.App = 1", ReadReport(Path.Combine(sjisDir, "VB6Analyzer_Report.txt")))
        ' The UTF-8 copy is read with the encoding named explicitly.
        RunAnalyzer(utf8Dir, "/enc:utf-8")
        Assert.Contains("日本.App = 1", ReadReport(Path.Combine(utf8Dir, "VB6Analyzer_Report.txt")))
    End Sub

    <Fact>
    Public Sub HelpBadOptionAndMissingFolderStopTheRun()
        Dim dir As String = NewFolder()

        Assert.Contains("Syntax:", RunAnalyzer(dir, "/help").Output)
        Dim bad = RunAnalyzer(dir, "/bogus").Output
        Assert.Contains("Invalid option: /bogus", bad)
        Assert.Contains("Syntax:", bad)
        Assert.Contains("Directory not found: nowhere", RunAnalyzer(dir, "nowhere").Output)
        ' None of the three stopped runs may leave a report file in the folder.
        Assert.Empty(Directory.GetFiles(dir))
    End Sub

    <Fact>
    Public Sub DetailsAddsPerFileBlocks()
        Dim dir As String = MakeSampleTree()
        ' A run without /details is kept as the baseline for the check at the end.
        Dim plain = RunAnalyzer(dir, ".", "/out:plain.txt")
        Dim run = RunAnalyzer(dir, ".", "/details", "/out:r.txt")

        ' "Code chars" is expected to be the first statistic under a per-file header.
        Dim formBlock As String = "Main.frm (Form)" & vbCrLf & "  Code chars = "
        ' The form's components follow its last statistic; the summary block has them under its header.
        Dim components As String = "  Total lines = 7" & vbCrLf & "  VB.CommandButton = 1" & vbCrLf & "  --> Total = 1" & vbCrLf
        ' The same per-file blocks must appear both on the console and in the report file.
        For Each text As String In {run.Output, ReadReport(Path.Combine(dir, "r.txt"))}
            Assert.Contains(formBlock, text)
            Assert.Contains(components, text)
            Assert.Contains("Globals.bas (Module)", text)
        Next
        Assert.DoesNotContain("(Form)", plain.Output)
    End Sub

    <Fact>
    Public Sub CheckVerifiesReportChecksum()
        Dim dir As String = MakeSampleTree()
        ' The first run writes r.txt quietly, so the /check runs below have a report to verify.
        RunAnalyzer(dir, "/out:r.txt", "/quiet")

        ' /check only verifies the existing file: it does no parsing and exits with 0 when the
        ' checksum matches.
        Dim good = RunAnalyzer(dir, "/check", "/out:r.txt")
        Assert.Equal(0, good.ExitCode)
        Assert.Contains("passed", good.Output)
        Assert.DoesNotContain("Parsing", good.Output)

        Dim reportPath As String = Path.Combine(dir, "r.txt")
        ' The file is rewritten in UTF-16 so it stays readable, but one changed counter must break
        ' the checksum and give exit code 1.
        File.WriteAllText(reportPath, ReadReport(reportPath).Replace("MultiUse = 1", "MultiUse = 2"), Encoding.Unicode)
        Dim bad = RunAnalyzer(dir, "/check", "/out:r.txt")
        Assert.Equal(1, bad.ExitCode)
        Assert.Contains("FAILED", bad.Output)

        ' Checking a report file that does not exist gives the read-failure message.
        Assert.Contains("UNABLE TO READ REPORT FILE", RunAnalyzer(dir, "/check", "/out:none.txt").Output)
    End Sub

End Class
