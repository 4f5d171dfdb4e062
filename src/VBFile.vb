' Scans one classic Visual Basic source file and tallies its statistics and usage counts into the
' public ValueDictionary fields. The constructor only stores the path; Parse does all the work
' once. It reads the text, classifies the file by extension, and returns early with only a byte
' count for the binary extensions. For source files it splits off the leading designer block;
' EvalStats then measures the code section while stripping it step by step and hands the stripped
' text back by reference. Class or UserControl header flags are read from the raw text, components
' from the designer block, and keyword, type, constant and control usage from the stripped code,
' after which the Get...Description functions format the results.
Imports System.Text.RegularExpressions
Imports System.IO

''' <summary>
''' Each instance covers one file; the constructor fills nothing, so Parse must run before any
''' dictionary is read.
''' </summary>
Public Class VBFile

    ''' <summary>
    ''' Keys for CodeStats: binary files receive only STAT_BYTES, and source files receive the line
    ''' and char counts but never STAT_BYTES.
    ''' </summary>
    Public Const STAT_BYTES As String = "Total bytes"
    Public Const STAT_TOTALLINES As String = "Total lines"
    Public Const STAT_TOTALCHARS As String = "Total chars"
    Public Const STAT_EMPTYLINES As String = "Empty lines"
    Public Const STAT_REMARKLINES As String = "Remark lines"
    Public Const STAT_REMARKCHARS As String = "Remark chars"
    Public Const STAT_HIDDENLINES As String = "Hidden lines"
    Public Const STAT_HIDDENCHARS As String = "Hidden chars"
    Public Const STAT_CODELINES As String = "Code lines"
    Public Const STAT_CODECHARS As String = "Code chars"
    Public Const STAT_DESIGNERLINES As String = "Designer lines"
    Public Const STAT_DESIGNERCHARS As String = "Designer chars"
    Public Const STAT_EXECUTABLELINES As String = "Executable lines"
    Public Const STAT_TYPES As String = "Types"
    Public Const STAT_ENUMS As String = "Enums"
    Public Const STAT_METHODS As String = "Methods"
    Public Const STAT_PROPERTIES As String = "Properties"
    Public Const STAT_EVENTS As String = "Events"
    ''' <summary>
    ''' Class instancing keys for ClassAttributes: AnalyzeClassAttributes adds exactly one of these
    ''' six per class file.
    ''' </summary>
    Public Const STAT_CLASSPRIVATE As String = "Private"
    Public Const STAT_CLASSPUBLICNOTCREATABLE As String = "PublicNotCreatable"
    Public Const STAT_CLASSMULTIUSE As String = "MultiUse"
    Public Const STAT_CLASSGLOBALMULTIUSE As String = "GlobalMultiUse"
    Public Const STAT_CLASSSINGLEUSE As String = "SingleUse"
    Public Const STAT_CLASSGLOBALSINGLEUSE As String = "GlobalSingleUse"
    Public Const STAT_MTSCOMPONENT As String = "MTS Components"
    Public Const STAT_PERSISTABLE As String = "Persistable"
    Public Const STAT_DATASOURCE As String = "DataSource"
    Public Const STAT_SIMPLEBOUND As String = "SimpleBound"
    Public Const STAT_COMPLEXBOUND As String = "ComplexBound"
    ''' <summary>
    ''' The (Control) variants are used for UserControl files instead of the class-file keys above.
    ''' </summary>
    Public Const STAT_DATASOURCEACTIVEX As String = "DataSource (Control)"
    Public Const STAT_SIMPLEBOUNDACTIVEX As String = "SimpleBound (Control)"
    Public Const STAT_COMPLEXBOUNDACTIVEX As String = "ComplexBound (Control)"
    ''' <summary>
    ''' Fixed keys for Keywords, DataTypes and ComClassNames, used where a match has no single name
    ''' of its own.
    ''' </summary>
    Public Const KEY_MISSINGOPTIONEXPLICIT As String = "Option Explicit (missing)"
    Public Const KEY_FIXEDLENGTHSTRING As String = "String * NN"
    Public Const KEY_CREATEOBJECTEXPRESSION As String = "<expression>"
    Public Const KEY_DATAPROVIDER As String = "OLEDB data providers"

    ''' <summary>
    ''' Counts newlines, so a last line without a trailing newline is not counted: "a\r\nb" gives 1.
    ''' </summary>
    Private Const PATTERN_LINE As String = "\r?\n"
    ''' <summary>
    ''' Anchored at the start of the whole text, since no Multiline option is used. It takes the
    ''' VERSION line, any Object= lines and the Begin line (whose second token becomes progid), then
    ''' lines lazily up to the first line that is exactly End at column zero; indented End lines of
    ''' nested blocks do not stop it.
    ''' </summary>
    Private Const PATTERN_DESIGNER As String = "^VERSION\s+(?<ver>\S+)\s+(?<kind>.*?)\r?\n(Object\s*=.+\r?\n)*Begin\s+(?<progid>\S+).+\r?\n([^\r\n]*\r?\n)+?End\r?\n"
    ''' <summary>
    ''' Matches the blanks at each line start and before each newline, so replacing them with ""
    ''' trims every line and keeps the newlines.
    ''' </summary>
    Private Const PATTERN_SPACES As String = "((?<=^|\n)[ \t]*|[ \t]*(?=\r?\n))"
    ''' <summary>
    ''' After trimming, an empty line is just a newline at a line start; consecutive blank lines
    ''' match one by one because each match ends on a newline that satisfies the next lookbehind.
    ''' </summary>
    Private Const PATTERN_EMPTYLINE As String = "(?<=^|\n)[ \t]*\r?\n"
    ''' <summary>
    ''' Requires whitespace before the underscore, so an identifier ending in _ at the end of a line
    ''' is not taken as a continuation.
    ''' </summary>
    Private Const PATTERN_JOINLINES As String = "\s+_[ \t]*\r?\n[ \t]*"
    ''' <summary>
    ''' A full-line remark starts with an apostrophe or Rem; its newline is removed too, so the line
    ''' drops out of the later line count.
    ''' </summary>
    Private Const PATTERN_REMARKS As String = "(?<=^|\n)[ \t]*('|Rem\b).*\r?\n"
    Private Const PATTERN_EOLREMARKS As String = "('|\bRem\b).*?(?=\r?\n)"    'excludes the newline
    ''' <summary>
    ''' Matches only Attribute lines at column zero, which covers every Attribute line once
    ''' PATTERN_SPACES has trimmed the code.
    ''' </summary>
    Private Const PATTERN_HIDDEN As String = "(?<=^|\n)Attribute\b.*\r?\n"
    ''' <summary>
    ''' A literal cannot span a newline, and a doubled quote is consumed as content, so "a""b" is
    ''' one match.
    ''' </summary>
    Private Const PATTERN_STRINGS As String = """([^""\n]|"""")*"""
    ''' <summary>
    ''' Needs a preceding newline and at least one blank, so only indented nested Begin lines match
    ''' and the unindented top-level one does not; the progid stops at a space or a brace.
    ''' </summary>
    Private Const PATTERN_COMPONENT As String = "(?<=\n)[ \t]+Begin\s+(?<progid>[^ {]+)"

    ''' <summary>
    ''' Alternation order matters: On Error Resume Next is consumed whole, so its Resume is not
    ''' counted again, and Goto 0 is tried before a bare Goto.
    ''' </summary>
    Private Const PATTERN_KEYWORD As String = _
        "\b(?<keyword>VarPtr|StrPtr|ObjPtr|As New|AddressOf|" & _
        "On\s+Error\s+(Resume Next|Goto 0|Goto)|Resume( Next)?)\b"
    ''' <summary>
    ''' The optional on group spans the line greedily and backtracks to the last Goto or GoSub,
    ''' which separates On x GoTo/GoSub lists from plain jumps.
    ''' </summary>
    Private Const PATTERN_KEYWORD2 As String = _
        "\b(?<on>On\b[^\n]+)?\b(?<keyword>Goto|GoSub)\b"
    ''' <summary>
    ''' AnalyzeCode matches this without IgnoreCase, so only this exact casing counts.
    ''' </summary>
    Private Const PATTERN_OPTIONEXPLICIT As String = _
        "(?<=^|\n)[ \t]*Option Explicit\b"
    ''' <summary>
    ''' The String branch matches only the spaced form String * N; AnalyzeCode folds every such
    ''' capture into KEY_FIXEDLENGTHSTRING.
    ''' </summary>
    Private Const PATTERN_DATATYPES As String = _
        "\bAs\s+(?<datatype>AsyncProperty|Control|EventInfo|IEnumVariant|" & _
        "LicenseInfo|Object|PropertyBag|Variant|VBControlExtender|" & _
        "String\s+\*\s+)\b"
    Private Const PATTERN_CONSTANTS As String = _
        "\b(" & _
        "vbUseODBCCursor|vbBeginDrag|vbEndDrag|vbBlackness|vbInvert|vbMaskNotPen|" & _
        "vbMaskPen|vbMaskPenNot|vbMergeNotPen|vbMergePen|vbMergePenNot|vbNop|" & _
        "vbNotCopyPen|vbNotMaskPen|vbNotMergePen|vbNotXorPen|vbWhiteness|vbXorPen|" & _
        "adAsyncConnect|adCopyAllowEmulation|adCopyNonRecursive|adCopyOverWrite|" & _
        "adOpenDynamic|adOpenKeyset|adOpenForwardOnly|adOpenStatic|" & _
        "vbHitResultClose|vbHitResultHit|vbHitResultOutside|vbHitResultTransparent|" & _
        "vbLinkAutomatic|vbLinkManual|vbLinkNotify|" & _
        "vbLPColor|vbLPMonochrome|vbLPVGAColor|vbLPCustom|vbLPLarge|" & _
        "vbLPLargeShell|vbLPSmall|vbLPSmallShell|" & _
        "vbResCursor|vbPaletteModeContainer|vbPaletteModeCustom|vbPaletteModeHalftone|vbPaletteModeObject|" & _
        "vbPaletteModeUseZOrder|vbFromUnicode|vbHiragana|vbKatakana|vbNarrow|vbUnicode|vbWide|ccFlat|" & _
        "ccOrientationVertical|sbrKana|tabButtons|tabFlatButtons|cc2LeftUp|cc2RightDown|fsbTrack3D|dtpCustom|" & _
        "adAsyncFetch|adAsyncFetchNonBlocking|adExecuteStream|adFilterAffectedRecords|adFilterConflictingRecords|adFilterFetchedRecords|" & _
        "adFilterPendingRecords|adLockBatchOptimistic|adLockOptimistic|adLockPessimistic|adLockReadOnly|adMarshalAll|adMarshalModifiedOnly|" & _
        "adOpenAsync|adPersistADTG|adPersistXML|adResyncAllValues|adResyncUnderlyingValues)\b"
    ''' <summary>
    ''' The lookahead requires an = after the name, so only assignments count, such as DrawMode = 13
    ''' in the designer block.
    ''' </summary>
    Private Const PATTERN_CONTROLPROPERTIES As String = _
        "\b(BuddyProperty|ClipBehavior|ClipControls|DataBindings|DataSource|DrawMode|DropHighlight|EventsFrozen|FlatScrollBar|FontTransparent|HasDC|" & _
        "hImageList|HitBehavior|HotTracking|HoverSelection|LinkItem|LinkMode|LinkTimeout|OleRequestPendingMsgText|OleRequestPendingMsgTitle|" & _
        "OleRequestPendingTimeout|OleServerBusyMsgText|OleServerBusyMsgTitle|OleServerBusyRaiseError|OleServerBusyTimeout|Palette|PaletteMode|" & _
        "Printer\.Orientation|Screen\.MousePointer|SelectRange|ShowInTaskbar|WhatsThisButton|WhatsThisHelp)\b(?=\s*=)"
    ''' <summary>
    ''' Matched as bare words anywhere in the stripped code, with no = or call syntax required.
    ''' </summary>
    Private Const PATTERN_CONTROLMETHODS As String = _
        "\b(CanPropertyChange|Cls|Circle|ComputeControlSize|ColumnHeaderIcons|CreateDragImage|DataMemberChanged|Line|LinkPoke|LinkRequest|LinkSend|Point|PropertyChanged|" & _
        "PSet|SaveToolbar|ShowWhatsThis|TextHeight|TextWidth|RestoreToolbar)\b"
    ''' <summary>
    ''' \w+ includes underscores and backtracks, so Sub My_Box_DragDrop( still yields DragDrop.
    ''' </summary>
    Private Const PATTERN_CONTROLEVENTS As String = _
        "\bSub\s+\w+_(?<event>AccessKeyPress|AmbientChanged|AsyncReadComplete|AsyncReadProgress|DragDrop|DragOver|FontChanged|FormatSize|GetDataMember|LinkClose|" & _
        "LinkError|LinkExecute|LinkNotify|LinkOpen)\("

    ''' <summary>
    ''' The header patterns need a newline and indentation before the property name, as in the
    ''' indented lines of a file header block.
    ''' </summary>
    Private Const PATTERN_MULTIUSE As String = "\n\s+Multiuse\s+=\s+-1"
    ''' <summary>
    ''' The four Attribute lines must be consecutive and end in \r\n exactly; if they are not found,
    ''' every group is empty and the class falls into Private.
    ''' </summary>
    Private Const PATTERN_CLASSATTRIBUTES As String = _
        "\nAttribute VB_GlobalNameSpace = (?<global>True|False).*\r\nAttribute VB_Creatable = (?<creatable>True|False).*\r\nAttribute VB_PredeclaredId = (?<predeclareid>True|False).*\r\nAttribute VB_Exposed = (?<exposed>True|False)"
    Private Const PATTERN_MTSTRANSACTIONMODE As String = "\n\s+MTSTransactionMode\s+=\s+[1-4]"
    Private Const PATTERN_PERSISTABLE As String = "\n\s+Persistable\s+=\s+1"
    Private Const PATTERN_DATASOURCE As String = "\n\s+DataSourceBehavior\s+=\s+1"
    Private Const PATTERN_DATABOUND As String = "\n\s+DataBindingBehavior\s+=\s+(?<databound>1|2)"

    ''' <summary>
    ''' A declaration counts only when its keyword opens the line after an optional scope word, so
    ''' End Type, Exit Sub, RaiseEvent and Declare Function lines do not match.
    ''' </summary>
    Private Const PATTERN_SCOPE As String = "(?<=^|\n)[ \t]*(Private|Public|Friend)?[ \t]*"
    Private Const PATTERN_TYPES As String = PATTERN_SCOPE & "Type\s+"
    Private Const PATTERN_ENUMS As String = PATTERN_SCOPE & "Enum\s+"
    Private Const PATTERN_METHODS As String = PATTERN_SCOPE & "(Static\s+)?(Sub|Function)\s+"
    ''' <summary>
    ''' Only Property Get counts, so a Get/Let pair counts once and a Let-only property is not
    ''' counted.
    ''' </summary>
    Private Const PATTERN_PROPERTIES As String = PATTERN_SCOPE & "(Static\s+)?Property\s+Get\s+"
    Private Const PATTERN_EVENTS As String = PATTERN_SCOPE & "Event\s+"

    ''' <summary>
    ''' The lib group drops a trailing .dll case-insensitively, so Lib "Kernel32.DLL" and Lib
    ''' "kernel32" give the same library after lowercasing.
    ''' </summary>
    Private Const PATTERN_DECLARES As String = PATTERN_SCOPE & "Declare\s+(Function|Sub)\s+(?<name>\w+)\s+Lib\s+""(?<lib>.+?)(\.dll)?""\s*(Alias\s+""(?<alias>.+?)"")?"
    ''' <summary>
    ''' One string literal fills classname; any other argument takes the second branch and leaves
    ''' classname empty.
    ''' </summary>
    Private Const PATTERN_CREATEOBJECT As String = "\bCreateObject\((""(?<classname>.+?)""|[^\)]+)\)"
    ''' <summary>
    ''' Captures the text after Provider= inside a quoted connection string, up to a semicolon or
    ''' the closing quote, with trailing blanks trimmed.
    ''' </summary>
    Private Const PATTERN_OLEDBPROVIDERS As String = "\b(ConnectionString|OLEDBString)\s*=\s*"".*\bProvider\s*=\s*(?<provider>.+?)\s*(;|"")"

    Public ReadOnly FilePath As String
    ''' <summary>
    ''' Nothing until Parse; it then holds a binary label, a source kind chosen by extension, or
    ''' "unknown".
    ''' </summary>
    Public Kind As String
    ''' <summary>
    ''' Each dictionary belongs to this file and is filled by Increment calls during Parse; keys are
    ''' the matched text as written in the source unless a fixed key is used.
    ''' </summary>
    Public ClassAttributes As New ValueDictionary
    Public CodeStats As New ValueDictionary
    Public Components As New ValueDictionary
    Public ClassicDLLs As New ValueDictionary
    Public Declares As New ValueDictionary
    Public Keywords As New ValueDictionary
    Public DataTypes As New ValueDictionary
    Public ComClassNames As New ValueDictionary
    Public Constants As New ValueDictionary
    Public Properties As New ValueDictionary
    Public Methods As New ValueDictionary
    Public Events As New ValueDictionary
    Public DataProviders As New ValueDictionary
    ''' <summary>
    ''' Set before any work is done, so a Parse that throws partway is not retried on this instance.
    ''' </summary>
    Private Parsed As Boolean

    Public Sub New(ByVal filePath As String)
        Me.FilePath = filePath
    End Sub

    'Parse and fill all properties
    Public Sub Parse()
        If Parsed Then Return 'safe guard: Parse() has already been called
        Parsed = True

        Dim des As Match, desCode As String, code As String
        Dim extension As String, progId As String
        Dim text As String

        'get entire file content
        text = ReadTextFile(FilePath)
        extension = Path.GetExtension(FilePath).ToLower

        'check if it's a binary file
        Select Case extension
            Case ".res"
                Me.Kind = "Resource file"
            Case ".frx", ".ctx", ".dox", ".pgx", ".dca"  'pgx are VB6 property pages
                Me.Kind = "Binary file"
        End Select
        ' Only the binary branch sets Kind before this point, so a non-empty Kind means the file
        ' gets just its byte size.
        If Not String.IsNullOrEmpty(Me.Kind) Then
            'update statistics and exit
            Dim fi As New System.IO.FileInfo(FilePath)
            CodeStats(STAT_BYTES) = fi.Length
            Return
        End If

        'extract designer code
        des = Regex.Match(text, PATTERN_DESIGNER, RegexOptions.IgnoreCase)
        ' The match is anchored at the start of the text, so its length is exactly where the code
        ' begins; with no designer block it is empty and the code section is the whole text.
        desCode = des.Value

        'extract the kind of file
        Me.Kind = "unknown"
        ' The default also remains for a .dsr whose progid is not in the list below.
        Select Case extension
            Case ".frm" : Me.Kind = "Form"
            Case ".bas" : Me.Kind = "Module"
            Case ".cls" : Me.Kind = "Class"
            Case ".ctl" : Me.Kind = "UserControl"
            Case ".dob" : Me.Kind = "UserDocument"
            Case ".pag" : Me.Kind = "PropertyPage"
            Case ".dsr"
                ' With no designer match the group is empty and Kind stays unknown.
                progId = des.Groups("progid").Value
                Select Case progId
                    Case "{C0E45035-5775-11D0-B388-00A0C9055D8E}" : Me.Kind = "DataEnvironment"
                    Case "{78E93846-85FD-11D0-8487-00A0C90DC8A9}" : Me.Kind = "DataReport"
                    Case "{90290CCD-F27D-11D0-8031-00C04FB6C701}" : Me.Kind = "DHTMLlPage"
                    Case "{17016CEE-E118-11D0-94B8-00A0C91110ED}" : Me.Kind = "WebClass"
                    Case "{AC0714F6-3D04-11D1-AE7D-00A0C90F26F4}" : Me.Kind = "AddinDesigner"
                    Case "{C62A69F0-16DC-11CE-9E98-00AA00574A4F}" : Me.Kind = "MSFormDesigner"
                End Select
        End Select

        'extract the code section (cut the designer code)
        code = text.Substring(desCode.Length)

        'Evaluate the statistics
        EvalStats(text, desCode, code)

        'if it's a class, let's analyze the class attributes
        If Me.Kind = "Class" Then
            ' Header flags come from the raw text, because Attribute lines are stripped from the
            ' code and the header lies in the designer block.
            AnalyzeClassAttributes(text)
        ElseIf Me.Kind = "UserControl" Then
            AnalyzeControlAttributes(text)
        End If

        'work with the components
        AnalyzeDesignerCode(desCode)

        'Search for [CreateObject]/[Declare] statements, reserved words, misc statements
        AnalyzeCode(code)

    End Sub

    'Evaluate statistics
    Private Sub EvalStats(ByVal text As String, ByVal desCode As String, ByRef code As String)
        'this method removes all the remarks from the code

        Dim m As Match
        ' code is ByRef: each step rewrites it, and Parse's variable ends up holding the trimmed,
        ' joined, string-masked, remark-free text that AnalyzeCode scans. Order matters: counts
        ' come before removals, Declare and CreateObject run before masking, and masking runs
        ' before remark removal.
        Dim totalChars As Integer

        'Evaluate total size
        CodeStats(STAT_TOTALCHARS) = text.Length
        ' The totals use the untouched text, designer block included.
        CodeStats(STAT_TOTALLINES) = Regex.Matches(text, PATTERN_LINE).Count
        ' Designer figures are written only when a designer block exists.
        If desCode.Length > 0 Then
            CodeStats(STAT_DESIGNERCHARS) = desCode.Length
            CodeStats(STAT_DESIGNERLINES) = Regex.Matches(desCode, PATTERN_LINE).Count
        End If

        'remove all unnecessary spaces
        code = Regex.Replace(code, PATTERN_SPACES, "")
        ' Example: x = a & _ followed by an indented b becomes x = a & b, so a continued statement
        ' counts as one line.
        code = Regex.Replace(code, PATTERN_JOINLINES, " ")

        'Count empty lines and remove them from code
        CodeStats(STAT_EMPTYLINES) = Regex.Matches(code, PATTERN_EMPTYLINE).Count
        code = Regex.Replace(code, PATTERN_EMPTYLINE, "")

        'Count hidden attributes and remove them from code
        CodeStats(STAT_HIDDENLINES) = _
            Regex.Matches(code, PATTERN_HIDDEN, RegexOptions.IgnoreCase).Count
        ' Char counts are taken as the drop in length across a removal: totalChars before,
        ' code.Length after.
        totalChars = code.Length
        code = Regex.Replace(code, PATTERN_HIDDEN, "", RegexOptions.IgnoreCase)
        CodeStats(STAT_HIDDENCHARS) = totalChars - code.Length


        'Collect Declare statements
        Dim d As Match, [lib] As String, desc As String
        ' Example: Private Declare Function GetTickCount Lib "Kernel32.dll" () As Long adds 1 to
        ' ClassicDLLs("kernel32") and to Declares("GetTickCount (kernel32)"); with an Alias, the
        ' alias text replaces the name.
        For Each d In Regex.Matches(code, PATTERN_DECLARES, RegexOptions.IgnoreCase)
            [lib] = d.Groups("lib").Value.ToLower 'in Windows the case does not matter
            ClassicDLLs.Increment([lib], 1)
            desc = d.Groups("alias").Value
            If String.IsNullOrEmpty(desc) Then desc = d.Groups("name").Value
            desc &= String.Format(" ({0})", [lib])
            Declares.Increment(desc, 1)
        Next
        'Collect OLEDB providers
        ' Searches the whole raw text rather than code, so that connection strings set in the
        ' designer section are found too.
        For Each m In Regex.Matches(text, PATTERN_OLEDBPROVIDERS, RegexOptions.IgnoreCase)
            DataProviders.Increment(m.Groups("provider").Value, 1)
        Next

        'Collect CreateObject statements
        Dim cls As String
        ' Must run before strings are masked, because the class name is a literal. A call whose
        ' argument is not a single literal is counted under KEY_CREATEOBJECTEXPRESSION.
        For Each m In Regex.Matches(code, PATTERN_CREATEOBJECT, RegexOptions.IgnoreCase)
            ' Example: CreateObject("Lib1.Widget") counts Lib1.Widget, while CreateObject(progId)
            ' counts under <expression>.
            cls = m.Groups("classname").Value
            If cls.Length = 0 Then
                cls = KEY_CREATEOBJECTEXPRESSION
            End If
            ComClassNames.Increment(cls, 1)
        Next

        'Remove all quoted strings: it's important that we
        '1. do not confuse apostrophes inside strings with remark characters
        '2. recover about 30% of chars (this operation might be messy with international strings)
        code = Regex.Replace(code, PATTERN_STRINGS, AddressOf ReplaceQuotedString)

        'Count comment lines and remove them from code
        CodeStats(STAT_REMARKLINES) = Regex.Matches(code, PATTERN_REMARKS, RegexOptions.IgnoreCase).Count
        ' Taken after masking, so REMARKCHARS covers only remark text: the full-line remarks plus
        ' the end-of-line remarks.
        totalChars = code.Length

        code = Regex.Replace(code, PATTERN_REMARKS, "", RegexOptions.IgnoreCase)

        'remove remarks at the end of lines of code
        code = Regex.Replace(code, PATTERN_EOLREMARKS, "", RegexOptions.IgnoreCase)
        CodeStats(STAT_REMARKCHARS) = totalChars - code.Length

        'calculate code figures
        CodeStats(STAT_CODECHARS) = code.Length
        ' What remains after all removals is the code: CODECHARS is its length and CODELINES its
        ' newline count.
        CodeStats(STAT_CODELINES) = Regex.Matches(code, PATTERN_LINE).Count
        ' Sums the code, designer and hidden line counts read back from CodeStats.
        CodeStats(STAT_EXECUTABLELINES) = _
            CodeStats(STAT_CODELINES) + CodeStats(STAT_DESIGNERLINES) + CodeStats(STAT_HIDDENLINES)

        'count types, enums, methods, properties, and events
        CodeStats(STAT_TYPES) = Regex.Matches(code, PATTERN_TYPES, RegexOptions.IgnoreCase).Count
        CodeStats(STAT_ENUMS) = Regex.Matches(code, PATTERN_ENUMS, RegexOptions.IgnoreCase).Count
        CodeStats(STAT_METHODS) = Regex.Matches(code, PATTERN_METHODS, RegexOptions.IgnoreCase).Count
        CodeStats(STAT_PROPERTIES) = Regex.Matches(code, PATTERN_PROPERTIES, RegexOptions.IgnoreCase).Count
        ' These counts run on the stripped code, so declarations inside remarks or strings are not
        ' counted.
        CodeStats(STAT_EVENTS) = Regex.Matches(code, PATTERN_EVENTS, RegexOptions.IgnoreCase).Count

    End Sub

    ''' <summary>
    ''' Keeps the quotes and the length: "It's" (6 chars) becomes a quote, four § and a quote, and
    ''' an empty "" stays "". Char counts are unchanged, and no apostrophe survives to look like a
    ''' remark.
    ''' </summary>
    Private Function ReplaceQuotedString(ByVal m As Match) As String
        Return """" & New String("§"c, m.Length - 2) & """"
    End Function

    'Analyze the CLASS attributes in a regular .cls file
    Private Sub AnalyzeClassAttributes(ByVal text As String)
        ' Picks one key in order: not exposed gives Private, and exposed but not creatable gives
        ' PublicNotCreatable. Otherwise MultiUse = -1 chooses the MultiUse pair and
        ' VB_GlobalNameSpace the Global variant. Example: Exposed True, Creatable True,
        ' GlobalNameSpace False and MultiUse = -1 give MultiUse.
        Dim m As Match, key As String
        Dim isGlobal As Boolean, isCreatable As Boolean, isExposed As Boolean
        Dim isMultiuse As Boolean

        m = Regex.Match(text, PATTERN_CLASSATTRIBUTES, RegexOptions.IgnoreCase)
        isGlobal = (m.Groups("global").Value = "True")
        isCreatable = (m.Groups("creatable").Value = "True")
        isExposed = (m.Groups("exposed").Value = "True")

        'is it MultiUse?
        isMultiuse = Regex.IsMatch(text, PATTERN_MULTIUSE, RegexOptions.IgnoreCase)

        'calculate the statistic
        key = ""
        If Not isExposed Then
            key = STAT_CLASSPRIVATE
        ElseIf Not isCreatable Then
            key = STAT_CLASSPUBLICNOTCREATABLE
        ElseIf isMultiuse Then
            key = IIf(isGlobal, STAT_CLASSGLOBALMULTIUSE, STAT_CLASSMULTIUSE)
        Else
            key = IIf(isGlobal, STAT_CLASSGLOBALSINGLEUSE, STAT_CLASSSINGLEUSE)
        End If
        ClassAttributes.Increment(key, 1)
        ' Only MTSTransactionMode values 1 to 4 mark an MTS component.
        If Regex.IsMatch(text, PATTERN_MTSTRANSACTIONMODE, RegexOptions.IgnoreCase) Then
            ClassAttributes.Increment(STAT_MTSCOMPONENT, 1)
        End If
        If Regex.IsMatch(text, PATTERN_PERSISTABLE, RegexOptions.IgnoreCase) Then
            ClassAttributes.Increment(STAT_PERSISTABLE, 1)
        End If
        If Regex.IsMatch(text, PATTERN_DATASOURCE, RegexOptions.IgnoreCase) Then
            ClassAttributes.Increment(STAT_DATASOURCE, 1)
        End If
        ' DataBindingBehavior 1 maps to SimpleBound and 2 to ComplexBound; 0 or no such line adds
        ' nothing.
        m = Regex.Match(text, PATTERN_DATABOUND, RegexOptions.IgnoreCase)
        If m.Success Then
            key = IIf(m.Groups("databound").Value = "1", STAT_SIMPLEBOUND, STAT_COMPLEXBOUND)
            ClassAttributes.Increment(key, 1)
        End If
    End Sub

    ''' <summary>
    ''' UserControls get only the data source and binding keys, in their (Control) variants, with no
    ''' instancing classification.
    ''' </summary>
    Private Sub AnalyzeControlAttributes(ByVal text As String)
        Dim m As Match, key As String

        If Regex.IsMatch(text, PATTERN_DATASOURCE, RegexOptions.IgnoreCase) Then
            ClassAttributes.Increment(STAT_DATASOURCEACTIVEX, 1)
        End If
        m = Regex.Match(text, PATTERN_DATABOUND, RegexOptions.IgnoreCase)
        If m.Success Then
            key = IIf(m.Groups("databound").Value = "1", STAT_SIMPLEBOUNDACTIVEX, STAT_COMPLEXBOUNDACTIVEX)
            ClassAttributes.Increment(key, 1)
        End If
    End Sub

    Private Sub AnalyzeDesignerCode(ByVal desCode As String)
        Dim m As Match, progid As String

        ' Example: an indented Begin VB.CommandButton Command1 line adds 1 to
        ' Components("VB.CommandButton"); the top-level Begin of the file itself is not counted.
        For Each m In Regex.Matches(desCode, PATTERN_COMPONENT, RegexOptions.IgnoreCase)
            progid = m.Groups("progid").Value
            Components.Increment(progid, 1)
        Next

        ' Designer property assignments go into the same Properties dictionary that AnalyzeCode
        ' fills from the code.
        For Each m In Regex.Matches(desCode, PATTERN_CONTROLPROPERTIES, RegexOptions.IgnoreCase)
            Properties.Increment(m.Value, 1)
        Next
    End Sub

    ''' <summary>
    ''' code is the stripped text from EvalStats, so names inside masked strings or remarks are
    ''' never matched; it is ByVal, so the removal below does not reach Parse.
    ''' </summary>
    Private Sub AnalyzeCode(ByVal code As String)
        Dim m As Match, keyword As String, dataType As String, constant As String

        'search for keywords
        For Each m In Regex.Matches(code, PATTERN_KEYWORD, RegexOptions.IgnoreCase)
            keyword = m.Groups("keyword").Value
            Keywords.Increment(keyword, 1)
        Next

        ' Matches found above are removed first, so PATTERN_KEYWORD2 does not count the Goto of On
        ' Error Goto again. Example: On x GoSub A, B adds On GoSub, and a plain GoTo Done adds
        ' GoTo as written.
        code = Regex.Replace(code, PATTERN_KEYWORD, "", RegexOptions.IgnoreCase)
        For Each m In Regex.Matches(code, PATTERN_KEYWORD2, RegexOptions.IgnoreCase)
            keyword = m.Groups("keyword").Value
            If m.Groups("on").Value.Length > 0 Then keyword = "On " & keyword
            Keywords.Increment(keyword, 1)
        Next

        'see whether the Option Explicit statement is missing
        If Not Regex.IsMatch(code, PATTERN_OPTIONEXPLICIT) Then
            ' Checked once per file, so a file without the statement adds exactly one.
            Keywords.Increment(KEY_MISSINGOPTIONEXPLICIT, 1)
        End If

        'collect data types
        For Each m In Regex.Matches(code, PATTERN_DATATYPES, RegexOptions.IgnoreCase)
            ' Example: Dim s As String * 20 captures "String * " and is counted under
            ' KEY_FIXEDLENGTHSTRING; other captures are counted under their own name.
            dataType = m.Groups("datatype").Value
            'special handling for fixed length strings
            If dataType.Contains("*") Then dataType = KEY_FIXEDLENGTHSTRING
            DataTypes.Increment(dataType, 1)
        Next

        'collect constants
        For Each m In Regex.Matches(code, PATTERN_CONSTANTS, RegexOptions.IgnoreCase)
            constant = m.Value
            Constants.Increment(constant, 1)
        Next

        'collect control properties and methods
        For Each m In Regex.Matches(code, PATTERN_CONTROLPROPERTIES, RegexOptions.IgnoreCase)
            Properties.Increment(m.Value, 1)
        Next
        For Each m In Regex.Matches(code, PATTERN_CONTROLMETHODS, RegexOptions.IgnoreCase)
            Methods.Increment(m.Value, 1)
        Next
        ' Counted by event name only, so handlers on different controls for the same event share
        ' one key.
        For Each m In Regex.Matches(code, PATTERN_CONTROLEVENTS, RegexOptions.IgnoreCase)
            Events.Increment(m.Groups("event").Value, 1)
        Next
    End Sub

    Public Function GetStatsDescription() As String
        Dim s As String

        ' The first line is the path, then the kind in parentheses and a CRLF, such as
        ' src\Form1.frm (Form), followed by the CodeStats listing.
        s = String.Format("{1} ({2}){0}", vbCrLf, Me.FilePath, Me.Kind)
        s &= CodeStats.GetDescription("  ", False)
        Return s
    End Function

    Public Function GetComponentsDescription() As String
        Return Components.GetDescription("  ", True)
    End Function

End Class
