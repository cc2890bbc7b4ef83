''' <summary>
''' Orders rows held as vector(Of String) by a list of sort factors. Each factor is parsed from text
''' such as "-n2" into a direction, a comparison mode and a column index. initial, or the
''' constructor, rebuilds the list, and Compare then tries the factors in list order; the first
''' non-zero column result decides, so earlier factors take priority. Until factors exist, or when
''' either row is not a vector(Of String), every pair compares as equal.
''' </summary>
Public Class vectorStringComparer
    Implements IComparer
#Region "Support"
    ''' <summary>
    ''' Lists the letters of the three comparison modes that sortMethodDefine names.
    ''' </summary>
    Public Const typeSupport As String = "nsu"
#End Region
#Region "Class"
    Friend Class sortMethodDefine
        Friend Const number As Char = "n"c
        Friend Const [string] As Char = "s"c
        Friend Const utf8 As Char = "u"c
    End Class
#End Region
    Friend Class factorDefine
        Implements ICloneable
#Region "Datas"
        Friend columnIndex As Int32
        Friend ascend As Boolean
        Friend sortMethod As Char
#End Region
#Region "Methods"
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Dim d As New factorDefine
            d.columnIndex = columnIndex
            d.ascend = ascend
            d.sortMethod = sortMethod
            Return d
        End Function
#End Region
    End Class
#Region "Members"
    ''' <summary>
    ''' Stays Nothing until initial runs. parseFactor appends to it, so initial must create it
    ''' first.
    ''' </summary>
    Friend factors As vector(Of factorDefine) = Nothing
#End Region
#Region "Internal methods"
    Friend Function parseFactor(ByRef factor As String) As Boolean
        Dim ret As Boolean = True
        Dim parsed As New factorDefine
        Dim i, factorLength As Int32
        'Factor define: [+|-][s|n|u]<columnIndex>
        factorLength = strlen(factor)
        If isemptystring(factor) Then
            ret = False
            GoTo ending
        End If
        ' Example: "-n3" reads the sign (descending, i = 1), then the letter n (number mode, i =
        ' 2), then parses "3" as column 3. "2" has no sign or letter, so it becomes ascending
        ' string order on column 2. "+" alone fails because nothing follows the sign.
        i = 0
        'Ascend
        If factor(i) = "+"c Then
            parsed.ascend = True
            i += 1
        ElseIf factor(i) = "-"c Then
            parsed.ascend = False
            i += 1
        Else
            parsed.ascend = True
        End If
        'Sort method
        If i < factorLength Then
            ' Letters match in either case. Any other character stays in place as the start of the
            ' column index, and string mode is used.
            Select Case Char.ToLower(factor(i))
                Case sortMethodDefine.string
                    parsed.sortMethod = sortMethodDefine.string
                    i += 1
                Case sortMethodDefine.number
                    parsed.sortMethod = sortMethodDefine.number
                    i += 1
                Case sortMethodDefine.utf8
                    parsed.sortMethod = sortMethodDefine.utf8
                    i += 1
                Case Else
                    parsed.sortMethod = sortMethodDefine.string
            End Select
            'Column index
            ' A column part that is missing or not a number fails the factor.
            If Int32.TryParse(strright(factor, factorLength - i), parsed.columnIndex) = False Then
                ret = False
            End If
        Else
            ret = False
        End If
        'Append only a factor that parsed, so a failed one takes no part in Compare.
        If ret Then
            factors.push_back(parsed)
        End If
ending:
        Return ret
    End Function
#End Region
#Region "Interfaces"
    Public Function initial(ByRef factors As vector(Of String)) As Boolean
        Dim ret As Boolean = True
        ' Old factors are dropped even when the new list fails. A failed entry does not stop the
        ' later ones from being parsed and kept, so False means at least one entry was skipped.
        If Me.factors Is Nothing Then
            Me.factors = New vector(Of factorDefine)
        Else
            Me.factors.clear()
        End If
        If factors Is Nothing = False Then
            For i As Int32 = 0 To factors.size() - 1
                If parseFactor(factors(i)) = False Then
                    ret = False
                End If
            Next
        End If
        Return ret
    End Function
    Friend Function comparelite(ByRef x As vector(Of String), ByRef y As vector(Of String), ByRef factor As factorDefine) As Int32
        Dim ret As Int32
        'Check
        If (x Is Nothing = False) AndAlso _
           (y Is Nothing = False) AndAlso _
           (factor Is Nothing = False) AndAlso _
           factor.columnIndex < x.size() AndAlso _
           factor.columnIndex < y.size() Then
        Else
            ' A missing argument, or a row too short for the factor's column, makes this factor a
            ' tie, so Compare moves on to the next factor.
            ret = 0
            GoTo ending
        End If
        Select Case factor.sortMethod
            Case sortMethodDefine.number
                ' A field that is not a number reads as NaN, which Double.CompareTo puts below every
                ' number and equal to another NaN.
                Dim xValue, yValue As Double
                If Double.TryParse(x(factor.columnIndex), xValue) = False Then xValue = Double.NaN
                If Double.TryParse(y(factor.columnIndex), yValue) = False Then yValue = Double.NaN
                ret = xValue.CompareTo(yValue)
            Case sortMethodDefine.utf8
                Dim xUtf8, yUtf8 As bytes
                ' Compares the UTF-8 encodings of the two fields rather than the strings
                ' themselves. A missing (Nothing) field is encoded as "", as the text mode reads it.
                xUtf8 = New bytes(encoding.encoding.utf8.GetBytes(If(x(factor.columnIndex), "")))
                yUtf8 = New bytes(encoding.encoding.utf8.GetBytes(If(y(factor.columnIndex), "")))
                ret = xUtf8.CompareTo(yUtf8)
            Case Else
                Dim xValue As String = x(factor.columnIndex)
                Dim yValue As String = y(factor.columnIndex)
                ' Uses Visual Basic string operators, so the order follows the file's Option
                ' Compare setting, and Nothing compares equal to an empty string.
                If xValue > yValue Then
                    ret = 1
                ElseIf xValue < yValue Then
                    ret = -1
                Else
                    ret = 0
                End If
        End Select
        ' Example: "10" against "9" in number mode gives 1. With "-n" it becomes -1, so "10" sorts
        ' first.
        If factor.ascend = False Then
            ret = -ret
        End If
ending:
        Return ret
    End Function
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Int32 Implements IComparer.Compare
        On Error Resume Next
        Dim ret As Int32
        Dim xVector, yVector As vector(Of String)
        ' Preset to Nothing because On Error Resume Next skips a failed conversion below. The
        ' variable then stays Nothing and the result is 0.
        xVector = Nothing
        yVector = Nothing
        xVector = x
        yVector = y
        If (xVector Is Nothing = False) And (yVector Is Nothing = False) And factors Is Nothing = False Then
            For i As Int32 = 0 To factors.size() - 1
                ret = comparelite(xVector, yVector, factors(i))
                ' Any non-zero result ends the loop. With factors "n0" and "-s1", rows ("2","b")
                ' and ("2","a") tie on column 0; then "b" above "a" gives 1, negated to -1.
                If ret Then
                    Exit For
                End If
            Next
            Compare = ret
        End If
    End Function
    Public Sub New(Optional ByRef factors As vector(Of String) = Nothing)
        Me.factors = Nothing
        If factors Is Nothing = False Then
            initial(factors)
        End If
    End Sub
#End Region
End Class
