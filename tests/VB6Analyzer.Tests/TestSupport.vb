''' <summary>
''' Small VB6 inputs in temp folders, and the built program started as a separate process.
''' </summary>
Public Module TestSupport

    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "vb6a_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Writes the text with CRLF line endings, as VB6 does; UTF-8 without BOM unless an encoding is given.
    ''' </summary>
    Public Function WriteVB(dir As String, name As String, text As String, Optional enc As Encoding = Nothing) As String
        Dim filePath As String = Path.Combine(dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, text.Replace(vbLf, vbCrLf), If(enc, New UTF8Encoding(False)))
        Return filePath
    End Function

    ''' <summary>
    ''' A project group, a project, a form with a control and its .frx in a subfolder, a module
    ''' with two Declares, one continued onto a second line, and a MultiUse class.
    ''' </summary>
    Public Function MakeSampleTree() As String
        Dim dir As String = NewFolder()
        WriteVB(dir, "All.vbg", "VBGROUP 5.0" & vbLf & "StartupProject=App.vbp" & vbLf)
        WriteVB(dir, "App.vbp", "Type=Exe" & vbLf & "Form=forms\Main.frm" & vbLf & "Module=Globals; Globals.bas" & vbLf &
                "Class=CUser; CUser.cls" & vbLf & "Name=""App""" & vbLf)
        WriteVB(dir, "forms/Main.frm", "VERSION 5.00" & vbLf & "Begin VB.Form frmMain" & vbLf &
                "   Begin VB.CommandButton cmdOk" & vbLf & "   End" & vbLf & "End" & vbLf &
                "Attribute VB_Name = ""frmMain""" & vbLf & "Option Explicit" & vbLf)
        File.WriteAllBytes(Path.Combine(dir, "forms/Main.frx"), New Byte() {1, 2, 3, 0, 5})
        WriteVB(dir, "Globals.bas", "Attribute VB_Name = ""Globals""" & vbLf & "Option Explicit" & vbLf &
                "Public Declare Function GetTickCount Lib ""kernel32"" () As Long" & vbLf &
                "Public Declare Sub Sleep _" & vbLf & "    Lib ""kernel32"" (ByVal ms As Long)" & vbLf)
        WriteVB(dir, "CUser.cls", ClassText("False", "True", "True", -1))
        Return dir
    End Function

    Public Function ClassText(isGlobal As String, creatable As String, exposed As String, multiUse As Integer) As String
        Return "VERSION 1.0 CLASS" & vbLf & "BEGIN" & vbLf & "  MultiUse = " & multiUse & vbLf & "END" & vbLf &
               "Attribute VB_Name = ""C""" & vbLf & "Attribute VB_GlobalNameSpace = " & isGlobal & vbLf &
               "Attribute VB_Creatable = " & creatable & vbLf & "Attribute VB_PredeclaredId = False" & vbLf &
               "Attribute VB_Exposed = " & exposed & vbLf & "Option Explicit" & vbLf
    End Function

    ''' <summary>
    ''' Runs VB6Analyzer.dll with workDir as the working directory; returns its exit code and output.
    ''' </summary>
    Public Function RunAnalyzer(workDir As String, ParamArray args As String()) As (ExitCode As Integer, Output As String)
        Dim psi As New ProcessStartInfo("dotnet") With {.WorkingDirectory = workDir, .RedirectStandardOutput = True}
        psi.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "VB6Analyzer.dll"))
        For Each arg As String In args
            psi.ArgumentList.Add(arg)
        Next
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function

    Public Function ReadReport(filePath As String) As String
        Return File.ReadAllText(filePath, Encoding.Unicode)
    End Function

End Module
