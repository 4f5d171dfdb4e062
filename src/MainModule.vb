' Collects root folders and options from the command line, runs a VBFileStats scan over them, and
' saves a framed text report that ends with a checksum line. Main calls ProcessArguments first,
' which fills the module fields (DirList, OutFile, FileEncoding and the Do flags) that every later
' step reads. With /check no scan runs: the report at OutFile is reread and its last checksum line
' verified. Scanner progress arrives through InfoMessageHandler, and ReadTextFile reads a file
' with the encoding chosen at startup.
Imports System.Text
Imports System.IO

Module MainModule

    'WithEvents instance of main object extension
    Private WithEvents vbStats As New VBFileStats

    'List of directories to parse
    Private DirList As New List(Of String)

    ''' <summary>
    ''' Evaluated when the module initializes, so it uses the working directory at startup; /out:
    ''' replaces it, and /check reads from this same path.
    ''' </summary>
    Private OutFile As String = Path.Combine(Environment.CurrentDirectory, "VB6Analyzer_Report.txt")
    Private DoQuiet As Boolean
    Private DoDetails As Boolean
    Private DoCheck As Boolean
    Private FileEncoding As Encoding = Nothing
    'Label of the report's last line, written by Main and read back by /check
    Private Const CHECKSUM_LABEL As String = "Integrity checksum: "


    ''' <summary>
    ''' Returns the exit code: CheckReport's 0 or 1 with /check, otherwise the Integer default of 0,
    ''' even when saving fails.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer

        ' Japanese source is read by default; a valid /enc: option replaces this before any file
        ' is read. Code-page encodings such as this one need their provider registered first.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        FileEncoding = Encoding.GetEncoding("shift-jis")

        'mark start time
        Dim startTime As DateTime = Now

        'parse commandline arguments
        ProcessArguments(args)

        '/check verifies an existing report instead of scanning
        If DoCheck Then Return CheckReport(OutFile)

        'add all root directories
        For Each dir As String In DirList
            vbStats.AddDirectory(dir, True)
        Next

        'do the job
        vbStats.Parse()

        'get the report
        Dim report As String = vbStats.GetDescription(DoDetails)

        'add list of skipped folders if any
        If vbStats.ExcludedFolders.Count > 0 Then
            report &= "The following folders were excluded from parsing:" & vbCrLf
            For Each folder As String In vbStats.ExcludedFolders
                report &= "   " & folder & vbCrLf
            Next
        End If

        'add header/footer
        report = String.Format("---------------------------------------------------------------------------{0}" & _
                               "Report created by VB6 Bulk Analyzer (C) 2008 Example Software, Italy{0}" & _
                               "---------------------------------------------------------------------------{0}{0}" & _
                               "{1}{0}Creation time: {2}. Execution time: {3:N2} secs.{0}", _
                               vbCrLf, report, startTime, (Now - startTime).TotalSeconds)

        'display results
        If Not DoQuiet Then Console.WriteLine(report)

        'add integrity check
        report &= String.Format(CHECKSUM_LABEL & "{0}{1}", EvalChecksum(report), vbCrLf)

        'write the output file
        Try
            ' Written as UTF-16, the same encoding CheckReport reads with, so the checksummed
            ' characters come back unchanged.
            IO.File.WriteAllText(OutFile, report, Encoding.Unicode)
            Console.WriteLine("Report saved to file: {0}", OutFile)
        Catch ex As Exception
            Console.WriteLine("UNABLE TO CREATE REPORT FILE: " & ex.Message)
        End Try

    End Function

    Private Sub ProcessArguments(ByVal args() As String)

        Console.WriteLine("------------------------------------------------")
        Console.WriteLine("Visual Basic 6 Bulk Analyzer")
        Console.WriteLine("(C) 2008 Example Software, Italy")
        Console.WriteLine("------------------------------------------------")

        'process commandline options
        For Each arg As String In args
            ' Options are matched on this lowercased copy, but /out: and /enc: take their value
            ' from the original argument, so a path or encoding name keeps its case.
            Dim temp As String = arg.ToLower
            If temp.StartsWith("/out:") Then
                OutFile = arg.Substring(5)
            ElseIf "/quiet".IndexOf(temp) = 0 Then
                ' Reached when the argument is a prefix of /quiet, so /q works too; since this
                ' test comes first, a bare / or an empty argument also lands here.
                DoQuiet = True
            ElseIf temp.StartsWith("/enc:") Then
                Dim encName As String = arg.Substring(5)
                Try
                    ' On an unknown name, the previous encoding (shift-jis, or an earlier /enc:)
                    ' stays in effect.
                    FileEncoding = Encoding.GetEncoding(encName)
                Catch ex As Exception
                    Console.WriteLine("Invalid encoding: {0}", encName)
                End Try
            ElseIf "/details".IndexOf(temp) = 0 Then
                DoDetails = True
            ElseIf "/check".IndexOf(temp) = 0 Then
                DoCheck = True
            ElseIf "/help".IndexOf(temp) = 0 Then
                DisplaySyntax()
            ElseIf arg.StartsWith("/") Then
                Console.WriteLine("Invalid option: " & arg)
                DisplaySyntax()
            ElseIf Not Directory.Exists(arg) Then
                ' The End statement below stops the process at once, and no report is written.
                Console.WriteLine("Directory not found: " & arg)
                End
            Else
                'a potential root folder
                DirList.Add(arg)
            End If
        Next

        'if folder list is empty, add current directory
        If DirList.Count = 0 Then
            DirList.Add(Environment.CurrentDirectory)
        End If
    End Sub

    ''' <summary>
    ''' Ends the process after printing, so /help or an unknown option stops argument parsing and no
    ''' scan runs.
    ''' </summary>
    Private Sub DisplaySyntax()

        Console.WriteLine("")
        Console.WriteLine("Syntax: ")
        Console.WriteLine("         VB6ANALYZER dirname [,dirname2 ...] [options]")
        Console.WriteLine("where")
        Console.WriteLine("         dirname         one or more folders to be parsed")
        Console.WriteLine("                         (if omitted, current directory is assumed.)")
        Console.WriteLine("options:")
        Console.WriteLine("         /out:filename   name of the report file to be created. (If omitted,")
        Console.WriteLine("                         creates VB6Analyzer_Report.txt in current directory.)")
        Console.WriteLine("         /quiet          omits names of files being parsed")
        Console.WriteLine("         /enc:xxxxx      uses the specified encoding when reading files")
        Console.WriteLine("                         use /enc:shift-jis for dealing for Japanese source files")
        End

    End Sub

    Private Sub InfoMessageHandler(ByVal sender As Object, ByVal e As InfoMessageEventArgs) Handles vbStats.InfoMessage
        ' Hooked to the scanner through the WithEvents field; /quiet silences these messages as
        ' well as the console report.
        If Not DoQuiet Then Console.WriteLine(e.Message)
    End Sub

    ''' <summary>
    ''' Weights each character code by its position, cycling 1 to 131 and then back to 1. For
    ''' example, "AB" gives 65*1 + 66*2 = 197. A Long total keeps long reports from overflowing.
    ''' </summary>
    Private Function EvalChecksum(ByVal text As String) As Long

        Dim count As Integer
        Dim sum As Long = 0
        For Each ch As Char In text
            count = (count Mod 131) + 1
            sum += Asc(ch) * count
        Next

        Return sum
    End Function

    ''' <summary>
    ''' Recomputes EvalChecksum of the text before the last checksum line and compares it with the
    ''' number on that line; returns 0 when they match, else 1.
    ''' </summary>
    Private Function CheckReport(ByVal fileName As String) As Integer
        Dim text As String
        Try
            text = IO.File.ReadAllText(fileName, Encoding.Unicode)
        Catch ex As Exception
            Console.WriteLine("UNABLE TO READ REPORT FILE: " & ex.Message)
            Return 1
        End Try

        ' The last occurrence is used, so the text before it is exactly what Main checksummed when
        ' the file is unchanged.
        Dim pos As Integer = text.LastIndexOf(CHECKSUM_LABEL)
        ' Trim drops the CRLF that Main appended after the number; a missing label fails the
        ' check.
        If pos >= 0 AndAlso EvalChecksum(text.Substring(0, pos)).ToString = text.Substring(pos + CHECKSUM_LABEL.Length).Trim Then
            Console.WriteLine("Integrity check passed: {0}", fileName)
            Return 0
        End If
        Console.WriteLine("Integrity check FAILED: {0}", fileName)
        Return 1
    End Function

    Private Function GetSystemDescription() As String
        Dim sb As New StringBuilder
        sb.AppendLine("System Info")
        sb.Append("  Operating system: ").AppendLine(Environment.OSVersion.ToString)
        ' Environ returns an empty string when the variable is not set.
        sb.Append("  Processor: ").AppendLine(Environ("PROCESSOR_IDENTIFIER"))

        Return sb.ToString
    End Function

    Public Function ReadTextFile(ByVal fileName As String) As String
        ' Without an encoding, ReadAllText falls back to its own default detection.
        If FileEncoding Is Nothing Then
            Return IO.File.ReadAllText(fileName)
        Else
            Return IO.File.ReadAllText(fileName, FileEncoding)
        End If
    End Function

End Module
