' Gathers VB6 files, projects and project-group paths, either added one by one or found by
' extension while scanning directories, and then aggregates statistics about them. Parse runs each
' project's parser first and each file's parser second, raising InfoMessage before each one, and
' merges their results into the category ValueDictionary totals. Every Add call clears the Parsed
' flag, so the next Parse clears and rebuilds all totals. GetDescription only formats what is
' already stored, so Parse must be called first or the category sections stay empty.
Imports System.IO

''' -----------------------------------------------------------------------------
''' Collects statistics and info from a bunch of VB6 files.
''' -----------------------------------------------------------------------------
Public Class VBFileStats

    '--- Other stats
    Public Const STAT_PROJECTGROUPS As String = "Project groups"
    Public Const STAT_RESOURCEFILES As String = "Resource files"

    '--- Progress messages raised while parsing
    Public Event InfoMessage As InfoMessageEventHandler

    '--- Fields filled by individual files
    Public Projects As New List(Of VBProject)
    Public Files As New List(Of VBFile)
    ''' <summary>
    ''' Within this class group paths are never parsed; only their count appears, on the Projects
    ''' line of GetDescription.
    ''' </summary>
    Public ProjectGroups As New List(Of String)

    '--- Collected statistics
    Public ProjectKinds As New ValueDictionary
    ''' <summary>
    ''' Keys come from VBProject.Parse in the form "description v.version (file)", summed across
    ''' projects.
    ''' </summary>
    Public References As New ValueDictionary
    ''' <summary>
    ''' Keys are file kinds pluralized by MakePlural, so one VB6 class file is counted under
    ''' "Classes" when its kind is "Class".
    ''' </summary>
    Public FileKinds As New ValueDictionary
    Public ClassAttributes As New ValueDictionary
    Public CodeStats As New ValueDictionary
    Public Components As New ValueDictionary
    Public ClassicDLLs As New ValueDictionary
    Public Declares As New ValueDictionary
    Public Keywords As New ValueDictionary
    Public DataTypes As New ValueDictionary
    Public Constants As New ValueDictionary
    Public ComClassNames As New ValueDictionary
    Public Properties As New ValueDictionary
    Public Methods As New ValueDictionary
    Public Events As New ValueDictionary
    Public DataProviders As New ValueDictionary

    '--- Directories excluded from parsing
    Public ExcludedFolders As New List(Of String)

    '--- True if the parsing methods have already been executed
    Private Parsed As Boolean


    ''' <summary>
    ''' There is no duplicate check, so the same path added twice becomes two entries and is counted
    ''' twice after Parse.
    ''' </summary>
    Public Sub AddFile(filePath As String)
        ' Add a VB6 file
        Files.Add(New VBFile(filePath))
        Parsed = False
    End Sub

    Public Sub AddProject(filePath As String)
        ' Add a VB6 project
        Projects.Add(New VBProject(filePath))
        Parsed = False
    End Sub

    Public Sub AddProjectGroup(filePath As String)
        ' Add a VB6 project group
        ProjectGroups.Add(filePath)
        Parsed = False
    End Sub

    ''' <summary>
    ''' Any exception inside a directory adds that directory to ExcludedFolders and skips its
    ''' remaining files and subdirectories; entries added before the failure stay. A failing
    ''' subdirectory is caught in its own recursive call, so the parent keeps going.
    ''' </summary>
    Public Sub AddDirectory(dirPath As String, Optional includeSubDirs As Boolean = False)
        ' Add VB/object files in a directory to the collection of recognized files

        Dim ext As String, filePath As String, subDir As String
        Try
            For Each filePath In Directory.GetFiles(dirPath, "*.*")
                ' Lower-casing makes the match case-insensitive, so ".FRM" counts the same as
                ' ".frm".
                ext = Path.GetExtension(filePath).ToLower()
                Select Case ext
                    Case ".frm", ".bas", ".cls", ".ctl", ".dob", ".pag", ".dsr", ".res", ".frx", ".ctx", ".dox", ".pgx", ".dca"
                        AddFile(filePath)
                    Case ".vbp"
                        AddProject(filePath)
                    Case ".vbg"
                        AddProjectGroup(filePath)
                End Select
            Next

            ' Deal with subdirectories
            If includeSubDirs Then
                For Each subDir In Directory.GetDirectories(dirPath)
                    AddDirectory(subDir, includeSubDirs)
                Next
            End If
        Catch ex As Exception
            ' Exceptional condition found
            ExcludedFolders.Add(dirPath)
        End Try
    End Sub

    ''' <summary>
    ''' Projects are parsed before files; each pass raises a 1-based progress message such as
    ''' "Parsing file 3/10 path".
    ''' </summary>
    Public Sub Parse()
        ' Parses all code files and projects

        If Parsed Then Exit Sub
        Parsed = True

        '--- First, clean collections
        ProjectKinds.Clear()
        References.Clear()
        FileKinds.Clear()
        ClassAttributes.Clear()
        CodeStats.Clear()
        Components.Clear()
        ClassicDLLs.Clear()
        Declares.Clear()
        Keywords.Clear()
        DataTypes.Clear()
        Constants.Clear()
        ComClassNames.Clear()
        Properties.Clear()
        Methods.Clear()
        Events.Clear()
        DataProviders.Clear()

        '--- First pass: parse all project files
        Dim prjCount As Integer = 0
        For Each prj As VBProject In Projects
            prjCount += 1
            Dim message As String = String.Format("Parsing project {0}/{1} {2}", prjCount, Projects.Count, prj.FilePath)
            RaiseEvent InfoMessage(Me, New InfoMessageEventArgs(message))
            prj.Parse()
            ' A project whose text has no recognized Type= line is counted under "unknown".
            ProjectKinds.Increment(prj.Kind, 1)
            References.Merge(prj.References)
        Next

        '--- Second pass: parse all code files
        Dim fileCount As Integer = 0
        For Each vbf As VBFile In Files
            fileCount += 1
            Dim message As String = String.Format("Parsing file {0}/{1} {2}", fileCount, Files.Count, vbf.FilePath)
            RaiseEvent InfoMessage(Me, New InfoMessageEventArgs(message))
            vbf.Parse()
            ' MakePlural turns a kind such as "Class" into "Classes".
            FileKinds.Increment(MakePlural(vbf.Kind), 1)
            ClassAttributes.Merge(vbf.ClassAttributes)
            CodeStats.Merge(vbf.CodeStats)
            Components.Merge(vbf.Components)
            ClassicDLLs.Merge(vbf.ClassicDLLs)
            Declares.Merge(vbf.Declares)
            Keywords.Merge(vbf.Keywords)
            DataTypes.Merge(vbf.DataTypes)
            Constants.Merge(vbf.Constants)
            ComClassNames.Merge(vbf.ComClassNames)
            Properties.Merge(vbf.Properties)
            Methods.Merge(vbf.Methods)
            Events.Merge(vbf.Events)
            DataProviders.Merge(vbf.DataProviders)
        Next

    End Sub

    ''' <summary>
    ''' Sections whose dictionary is empty are omitted, but the project list is always appended,
    ''' even when there are no projects.
    ''' </summary>
    Public Function GetDescription(Optional showDetails As Boolean = False) As String
        ' Return a textual description of data in this object

        Dim retval As String = ""
        retval &= MakeDescriptionLine("Projects", ProjectKinds, True, String.Format(" ({0} groups)", ProjectGroups.Count))
        retval &= MakeDescriptionLine("Files", FileKinds, True)
        retval &= MakeDescriptionLine("Code stats", CodeStats)
        retval &= MakeDescriptionLine("TypeLib references", References, True)
        retval &= MakeDescriptionLine("Controls and Components", Components, True)
        ' DLLs is the only category listed without totals.
        retval &= MakeDescriptionLine("DLLs", ClassicDLLs, False)
        retval &= MakeDescriptionLine("Declares", Declares, True)
        retval &= MakeDescriptionLine("Classes", ClassAttributes, True)
        retval &= MakeDescriptionLine("Keywords", Keywords, True)
        retval &= MakeDescriptionLine("Data types", DataTypes, True)
        retval &= MakeDescriptionLine("Constants", Constants, True)
        retval &= MakeDescriptionLine("Properties", Properties, True)
        retval &= MakeDescriptionLine("Methods", Methods, True)
        retval &= MakeDescriptionLine("Events handlers", Events, True)
        retval &= MakeDescriptionLine("CreateObject arguments", ComClassNames, True)
        retval &= MakeDescriptionLine("OLEDB providers", DataProviders, True)

        ' Details: each file's statistics, then its components where it has any.
        If showDetails Then
            For Each vbf As VBFile In Files
                retval &= vbf.GetStatsDescription()
                If vbf.Components.Count > 0 Then retval &= vbf.GetComponentsDescription()
            Next
        End If

        retval &= GetProjectList()

        Return retval
    End Function

    Private Function MakeDescriptionLine(header As String, dict As ValueDictionary, _
                                         Optional includeTotals As Boolean = False, _
                                         Optional appendText As String = "") As String
        ' An empty dictionary returns an empty string, so the header and any appended text
        ' disappear with it.
        If dict.Count = 0 Then Return ""
        Dim retval As String = header & vbCrLf & dict.GetDescription("  ", includeTotals)
        If appendText.Length > 0 Then
            ' The text goes in before the last two characters; when the description ends in CRLF,
            ' " (2 groups)" lands at the end of its last line rather than after the line break.
            retval = retval.Insert(retval.Length - 2, appendText)
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Matching is case-sensitive: "Property" gives "Properties", "Class" gives "Classes", "Form"
    ''' gives "Forms", and text ending in "&gt;" is returned unchanged.
    ''' </summary>
    Private Function MakePlural(text As String) As String
        If text.EndsWith(">") Then Return text
        If text.EndsWith("y") Then Return text.Substring(0, text.Length - 1) & "ies"
        If text.EndsWith("s") Then Return text & "es"
        Return text & "s"
    End Function

    ''' <summary>
    ''' Writes one "Name=item;item" line per project between tags. The items already carry
    ''' VBProject's type prefix, for example "MyApp=F:Form1;M:Module1".
    ''' </summary>
    Private Function GetProjectList() As String
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("<ProjectList>")
        For Each prj As VBProject In Projects
            ' A project with no references produces "Name=" with nothing after it.
            Dim allFiles As String = String.Join(";", prj.Files.ToArray())
            sb.AppendLine(prj.Name & "=" & allFiles)
        Next
        sb.AppendLine("</ProjectList>")
        Return sb.ToString()
    End Function

End Class
