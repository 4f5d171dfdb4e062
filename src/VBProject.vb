Imports System.Text.RegularExpressions
Imports System.IO

''' -----------------------------------------------------------------------------
''' Represents a VB6 project (.vbp) file.
''' -----------------------------------------------------------------------------
Public Class VBProject

    '--- Regular expression patterns used to extract info from file
    Private Const PATTERN_TYPE As String = "(?<=^|\n)Type=(?<type>Exe|OleExe|OleDll|Control)\b"
    ''' <summary>
    ''' The version is the text between the first two #. The file is the last name.ext token before
    ''' the final #. The description runs to the end of the line.
    ''' </summary>
    Private Const PATTERN_REFERENCES As String = "(?<=^|\n)Reference=.+?#(?<ver>.+?)#.+?#.*(?<file>\b\w+\.\w+)#(?<descr>.+?)\r?\n"
    ''' <summary>
    ''' Class and Module entries are "Name; path" and the name is kept. Form and UserControl entries
    ''' give only a path.
    ''' </summary>
    Private Const FILE_REFERENCES As String = "^\s*Form\s*=\s*(?<form>.+)$|" & _
                                              "^\s*Class\s*=\s*(?<classname>.+?)\s*;\s*(?<class>.+)$|" & _
                                              "^\s*Module\s*=\s*(?<modulename>.+?)\s*;\s*(?<module>.+)$|" & _
                                              "^\s*UserControl\s*=\s*(?<usercontrol>.+)$|" & _
                                              "^\s*Name\s*=\s*(?<prjname>.+)$"

    '--- Full name of the file
    Public ReadOnly FilePath As String

    '--- The kind of project
    Public Kind As String = "unknown"

    '--- The list of type libraries referenced by this project
    Public References As New ValueDictionary

    '--- The name of the project
    Public Name As String

    '--- The names of the files referenced by this project
    Public Files As New List(Of String)

    '--- True if the parsing method has already been executed
    Private Parsed As Boolean


    Public Sub New(filePath As String)
        Me.FilePath = filePath
    End Sub

    Public Sub Parse()
        ' Extract information from the code file

        If Parsed Then Exit Sub
        ' Set first so a repeat call cannot add References and Files a second time.
        Parsed = True

        Dim fileContents As String = ReadTextFile(FilePath)

        '--- Read the project type, stored after "Type="
        Dim m As Match = Regex.Match(fileContents, PATTERN_TYPE, RegexOptions.IgnoreCase)
        ' Kind stays "unknown" when there is no Type= line or it holds another value.
        If m.Success Then
            Kind = m.Groups("type").Value
        End If

        '--- Read type library references
        Dim descr, refinfo As String, m2 As Match
        For Each m2 In Regex.Matches(fileContents, PATTERN_REFERENCES, RegexOptions.IgnoreCase)
            descr = m2.Groups("descr").Value
            ' An empty description makes the lazy group capture the lone CR before the line feed.
            If descr = vbCr Then descr = "<missing description>"
            refinfo = String.Format("{0} v.{1} ({2})", descr, m2.Groups("ver").Value, m2.Groups("file").Value)
            References.Increment(refinfo, 1)
        Next

        '--- Read file references
        fileContents = fileContents.Replace(vbCr, "")   ' avoid problem with regex on Windows
        Dim item As String, code As String
        For Each m2 In Regex.Matches(fileContents, FILE_REFERENCES, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            item = Nothing : code = Nothing
            If m2.Groups("form").Success Then
                item = GetBaseFileName(m2.Groups("form").Value)
                code = "F"
            ElseIf m2.Groups("module").Success Then
                item = m2.Groups("modulename").Value
                code = "M"
            ElseIf m2.Groups("class").Success Then
                item = m2.Groups("classname").Value
                code = "C"
            ElseIf m2.Groups("usercontrol").Success Then
                item = GetBaseFileName(m2.Groups("usercontrol").Value)
                code = "U"
            ElseIf m2.Groups("prjname").Success Then
                ' Project name
                Name = m2.Groups("prjname").Value   ' could be a quoted string
                ' Removes surrounding quotes only: "MyApp" in quotes becomes MyApp.
                Name = Regex.Replace(Name, "^""(?<name>.+)""$", "${name}")
                ' Skip the store so the project name never enters Files.
                Continue For
            End If
            ' Produces entries like "F:Main" or "C:CUser".
            item = String.Format("{0}:{1}", code, item)

            '--- Store in list
            Files.Add(item)
        Next

    End Sub

    ''' <summary>
    ''' Example: "..\forms\Main.frm" returns "Main".
    ''' </summary>
    Private Function GetBaseFileName(fileName As String) As String
        ' Strip path and extension from the argument; VB6 writes "\", which only Windows reads
        ' as a separator.
        fileName = Path.GetFileName(fileName.Replace("\"c, "/"c))
        If fileName.Contains(".") Then
            ' Extensions
            fileName = Path.GetFileNameWithoutExtension(fileName)
        End If
        Return fileName
    End Function

End Class
