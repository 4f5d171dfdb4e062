''' <summary>
''' Handles a dictionary of Key/Long counters
''' </summary>
''' <remarks></remarks>
Public Class ValueDictionary
    Inherits SortedDictionary(Of String, Long)

    ''' <summary>
    ''' we provide a custom string comparer that ignore case differences
    ''' </summary>
    ''' <remarks></remarks>
    Private Class CaseInsensitiveStringComparer
        Inherits StringComparer

        ''' <summary>
        ''' SortedDictionary orders and finds keys through Compare alone, so keys differing only in
        ''' case share one entry.
        ''' </summary>
        Public Overrides Function Compare(ByVal x As String, ByVal y As String) As Integer
            Return String.Compare(x, y, True)
        End Function

        Public Overrides Function Equals(ByVal x As String, ByVal y As String) As Boolean
            Return String.Compare(x, y, True) = 0
        End Function

        Public Overrides Function GetHashCode(ByVal obj As String) As Integer
            Return obj.ToLowerInvariant.GetHashCode
        End Function
    End Class

    Sub New()
        'pass the custom comparer to the Base constructor
        MyBase.New(New CaseInsensitiveStringComparer)
    End Sub

    ''' <summary>
    ''' adds a number to the counter of a key
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Sub Increment(ByVal key As String, Optional ByVal value As Long = 1)
        ' Existing keys go through the default property, so a total reaching zero removes the key;
        ' a new key is stored even when value is 0.
        If Not ContainsKey(key) Then Add(key, value) _
        Else Me(key) += value
    End Sub

    ''' <summary>
    ''' adds the content of another dictionary to the current dict
    ''' </summary>
    ''' <param name="dict"></param>
    ''' <remarks></remarks>
    Sub Merge(ByVal dict As ValueDictionary)
        ' Goes through Increment so keys differing only in case are combined.
        For Each pair As KeyValuePair(Of String, Long) In dict
            Increment(pair.Key, pair.Value)
        Next
    End Sub

    ''' <summary>
    ''' returns the current value of a key
    ''' </summary>
    ''' <param name="key"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Property Value(ByVal key As String) As Long
        Get
            ' A missing key reads as 0 instead of throwing.
            Value = 0
            TryGetValue(key, Value)
        End Get
        Set(ByVal value As Long)
            ' This setter never stores zero, so listings and sums skip emptied keys.
            If value <> 0 Then
                MyBase.Item(key) = value
            ElseIf ContainsKey(key) Then
                Remove(key)
            End If
        End Set
    End Property

    ''' <summary>
    ''' returns the sum of all items' values
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property SumOfValues() As Long
        Get
            Dim total As Long = 0
            For Each pair As KeyValuePair(Of String, Long) In Me
                total += pair.Value
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' provides a detailed description of the object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetDescription(ByVal indent As String, Optional ByVal includeTotal As Boolean = False) As String
        Dim sb As New Text.StringBuilder
        ' Entries come out in case-insensitive key order.
        For Each pair As KeyValuePair(Of String, Long) In Me
            sb.AppendFormat("{0}{1} = {2}{3}", indent, pair.Key, pair.Value, vbCrLf)
        Next

        If includeTotal Then
            sb.AppendFormat("{0}--> Total = {1}{2}", indent, SumOfValues, vbCrLf)
        End If

        Return sb.ToString
    End Function


End Class
