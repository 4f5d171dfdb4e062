''' <summary>
''' The rules the report rests on, called on the public classes with small files.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Each file goes into a fresh temp folder through WriteVB, so LF line endings become CRLF
    ''' before Parse reads them.
    ''' </summary>
    Private Shared Function ParseFile(name As String, text As String) As VBFile
        Dim vbf As New VBFile(WriteVB(NewFolder(), name, text))
        vbf.Parse()
        Return vbf
    End Function

    ''' <summary>
    ''' Each row gives GlobalNameSpace, Creatable, Exposed and the MultiUse header value.
    ''' GlobalNameSpace True wins, Exposed False gives Private, Creatable False gives
    ''' PublicNotCreatable, and MultiUse 0 gives SingleUse.
    ''' </summary>
    <Theory>
    <InlineData("False", "True", "False", -1, "Private")>
    <InlineData("False", "False", "True", -1, "PublicNotCreatable")>
    <InlineData("False", "True", "True", -1, "MultiUse")>
    <InlineData("True", "True", "True", -1, "GlobalMultiUse")>
    <InlineData("False", "True", "True", 0, "SingleUse")>
    Public Sub ClassKindFollowsAttributes(isGlobal As String, creatable As String, exposed As String, multiUse As Integer, expected As String)
        Dim vbf As VBFile = ParseFile("C.cls", ClassText(isGlobal, creatable, exposed, multiUse))
        ' Comparing the whole key list means exactly one class kind may be recorded.
        Assert.Equal({expected}, vbf.ClassAttributes.Keys)
    End Sub

    <Fact>
    Public Sub CodeRulesForRemarksJumpsDeclaresAndStrings()
        Dim vbf As VBFile = ParseFile("M.bas", String.Join(vbLf, {
            "Attribute VB_Name = ""M""",
            "Option Explicit",
            "Private Declare Function GetWindowText Lib ""User32.DLL"" Alias ""GetWindowTextA"" (ByVal h As Long) As Long",
            "Private Declare Sub Sleep Lib ""kernel32"" (ByVal ms As Long)",
            "' a remark",
            "Rem another",
            "Sub Go()",
            "    Dim s As String * 10",
            "    s = ""it's 'no remark""  ' trailing remark",
            "    On Error GoTo Fail",
            "    On n GoTo 10, 20",
            "    GoTo 10",
            "Fail:",
            "End Sub", ""}))

        ' The key uses the Alias name when one is given. The DLL name is lowercased without its
        ' extension, so "User32.DLL" becomes "user32".
        Assert.Equal({"GetWindowTextA (user32)", "Sleep (kernel32)"}, vbf.Declares.Keys)
        ' Any fixed string length is counted under the one key "String * NN".
        Assert.Equal(1, vbf.DataTypes("String * NN"))
        ' Only whole-line remarks count here. The trailing remark and the apostrophes inside the
        ' string literal do not.
        Assert.Equal(2, vbf.CodeStats(VBFile.STAT_REMARKLINES))
        ' "' a remark" and "Rem another" with their CRLF, then "' trailing remark".
        Assert.Equal(12 + 13 + 17, vbf.CodeStats(VBFile.STAT_REMARKCHARS))
        ' Assert.Equal compares in order, so the keys must come back alphabetically, not in source
        ' order.
        Assert.Equal({"GoTo", "On Error GoTo", "On GoTo"}, vbf.Keywords.Keys)
    End Sub

    <Fact>
    Public Sub BinaryFilesGetOnlyBytesAndDesignersTheirKind()
        Dim frx As New VBFile(Path.Combine(NewFolder(), "F.frx"))
        File.WriteAllBytes(frx.FilePath, New Byte() {0, 1, 2, 3, 4, 5, 6})
        frx.Parse()
        ' A .frx is not parsed as text, so its only statistic is its byte count (7).
        Assert.Equal("Binary file", frx.Kind)
        Assert.Equal({VBFile.STAT_BYTES}, frx.CodeStats.Keys)
        Assert.Equal(7, frx.CodeStats(VBFile.STAT_BYTES))

        ' A .dsr whose Begin line carries this class ID is expected to be reported as DataReport.
        Dim dsr As VBFile = ParseFile("D.dsr", "VERSION 5.00" & vbLf &
            "Begin {78E93846-85FD-11D0-8487-00A0C90DC8A9} Report1" & vbLf & "   Caption = ""R""" & vbLf & "End" & vbLf)
        Assert.Equal("DataReport", dsr.Kind)
    End Sub

    <Fact>
    Public Sub ProjectReadsTypeReferencesFilesAndQuotedName()
        Dim prj As New VBProject(WriteVB(NewFolder(), "P.vbp", String.Join(vbLf, {
            "Type=OleDll",
            "Reference=*\G{00020430-0000-0000-C000-000000000046}#2.0#0#..\system32\stdole2.tlb#OLE Automation",
            "Reference=*\G{00000000-0000-0000-0000-000000000001}#1.0#0#C:\x\nodesc.dll#",
            "Form=forms\Main.frm",
            "Module=Globals; Globals.bas",
            "Class=CUser; CUser.cls",
            "UserControl=Ctl.ctl",
            "Name=""My App""", ""})))
        prj.Parse()

        Assert.Equal("OleDll", prj.Kind)
        ' Each key is description, "v." version and file name, with a placeholder when the
        ' description is empty. "<" sorting before "O" puts the placeholder first.
        Assert.Equal({"<missing description> v.1.0 (nodesc.dll)", "OLE Automation v.2.0 (stdole2.tlb)"}, prj.References.Keys)
        ' Forms and user controls take the file name without folder and extension. Modules and
        ' classes take the name before the semicolon.
        Assert.Equal({"F:Main", "M:Globals", "C:CUser", "U:Ctl"}, prj.Files)
        ' The quotes around the Name value are removed.
        Assert.Equal("My App", prj.Name)
    End Sub

    <Fact>
    Public Sub DictionaryKeysIgnoreCaseAndZeroTotalsDrop()
        Dim dict As New ValueDictionary
        dict.Increment("Foo")
        dict.Increment("FOO", 2)
        ' Keys match regardless of case, so the three spellings add up to 1 + 2 = 3.
        Assert.Equal(3, dict("foo"))
        ' Bringing the total back to 0 removes the entry, which leaves Count at 0.
        dict.Increment("foo", -3)
        Assert.Equal(0, dict.Count)
    End Sub

    <Fact>
    Public Sub StatsExcludeUnreadableFoldersAndPluralizeKinds()
        Dim dir As String = NewFolder()
        WriteVB(dir, "A.cls", "Option Explicit" & vbLf)
        WriteVB(dir, "B.cls", "Option Explicit" & vbLf)
        Dim stats As New VBFileStats
        stats.AddDirectory(dir)
        ' This folder does not exist. Parse is expected to list it as excluded instead of failing.
        stats.AddDirectory(Path.Combine(dir, "gone"))
        stats.Parse()

        Assert.Equal({Path.Combine(dir, "gone")}, stats.ExcludedFolders)
        ' File kinds are counted under plural names, so the two .cls files give "Classes" = 2.
        Assert.Equal(2, stats.FileKinds("Classes"))
    End Sub

End Class
