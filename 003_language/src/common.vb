Imports std
Imports base
Imports stringFilter

Public Module common
    ''' <summary>
    ''' Pairs are applied in array order, each on the previous result: ("a","b") then ("b","c")
    ''' turns "a" into "c". String.Replace is case-sensitive and throws on an empty search string.
    ''' </summary>
    Public Sub strrplc2(ByRef str As String, ByRef trans() As pair(Of String, String), Optional ByVal carecase As Boolean = true)
    Dim idx As integer

    For idx = 0 To trans.Length() - 1
        str = str.Replace(trans(idx).first, trans(idx).second)
    Next
    End Sub

    Public Sub strrplc2(ByRef str As String, ByRef trans As vector(Of pair(Of String, String)), Optional ByVal carecase As Boolean = true)
    strrplc2(str, trans.dataSeries, carecase)
    End Sub

    '/*
    '* parse a string to vector of string
    '* seperated by input parameter ,seperator
    '* all the substring is limit in the entity surrounded by surroundStr, 
    '* hencely the seperator within the entity surrounded by surroundStr will be kicked out
    '* e.g. str = ""abc"..123..""xyz""(""fgj) (from space to ')'), seperator = " ", surroundStr = """"
    '* parsing result: 1. abc   2.  3. 123 4. 5.  6.  7.  8. xyz 9. (fgj
    '* total 9
    '*/
    Public Sub strsepar(ByRef str As String, ByRef seperator As String, ByRef result As vector(Of String), 
                ByRef surroundStr As String, Optional ByVal ignoreEmptyEntity As Boolean = false, Optional ByVal ignoreSurroundChar As Boolean = true)
    Dim idx As Integer
    Dim lastpos As Integer
    Dim length As Integer
    Dim surrounde As Boolean

    ' surroundStr is a set of characters. Any one of them opens a quoted entity and any one closes
    ' it.
    If isEmptyString(surroundStr) Then
        strsepar(str, seperator, result, ignoreEmptyEntity)
        Exit Sub
    ElseIf result Is Nothing Then
        result = New vector(Of String)
    Else
        result.clear()
    End If


    ' With no separator, the whole string is the single entry.
    If isEmptyString(seperator) Then
        result.push_back(str)
        result.freeMemory()
        Exit Sub
    End If

    length = strlen(str)
    lastpos = 0
    surrounde = False
    idx = 0
    Do While idx < length
        If surroundStr.IndexOf(str(idx)) <> -1 Then
            ' Surround characters only toggle quoting and never act as separators.
            surrounde = Not surrounde
            If Not surrounde Then 'match a pair surrounder
                If ignoreSurroundChar Then
                    If (ignoreEmptyEntity AndAlso lastpos >= idx) Then 'escape '""', between 2 surroud char, and empty entity ignored
                        
                    Else
                        result.push_back(strmid(str, lastpos, idx - lastpos))
                    End If
                Else
                    If (ignoreEmptyEntity AndAlso lastpos >= idx - 1) Then 'escape '""', between 2 surroud char, and empty entity ignored
                        
                    Else
                        result.push_back(strmid(str, lastpos, idx - lastpos + 1))
                    End If
                End If

                lastpos = idx + 1

            Else 'start a new pair surrounder
                ' Text right before the opening surround character is an entity of its own.
                If lastpos < idx Then
                    result.push_back(strmid(str, lastpos, idx - lastpos))
                End If
                If ignoreSurroundChar Then
                    lastpos = idx + 1
                Else
                    lastpos = idx
                End If

            End If
        ElseIf (surrounde = False AndAlso 
                seperator.IndexOf(str(idx)) <> -1 AndAlso (idx = 0 OrElse surroundStr.IndexOf(str(idx - 1)) = -1)) Then 'seperator is not escaped
                
            ' Reached only for a separator outside quotes that does not directly follow a surround
            ' character. A separator right after a closing surround character is skipped below.
            If ((ignoreEmptyEntity AndAlso ignoreSurroundChar AndAlso lastpos >= idx) OrElse
                (ignoreEmptyEntity AndAlso (Not ignoreSurroundChar) AndAlso lastpos >= idx - 1)) Then
                
            Else
                result.push_back(strmid(str, lastpos, idx - lastpos))
            End If

            lastpos = idx + 1
        ElseIf surrounde = False AndAlso seperator.IndexOf(str(idx)) <> -1 Then
            lastpos = idx + 1
        End If

        idx = idx + 1
    Loop

    ' Text after the last split is kept, including text after an unclosed opening quote: "ab with
    ' a leading quote gives "ab". A trailing separator adds no empty entry in this overload.
    If lastpos < idx Then
        result.push_back(strmid(str, lastpos, idx - lastpos))
    End If

    result.freeMemory()
    End Sub

    ''' <summary>
    ''' Every character of seperator splits. Because the loop runs while lastpos &lt;= length,
    ''' "a,b," gives three entries with the last one empty. An empty str gives one empty entry
    ''' unless ignoreEmptyEntity is set.
    ''' </summary>
    Public Sub strsepar(ByRef str As String, ByRef seperator As String, ByRef result As vector(Of String), 
            Optional ByVal ignoreEmptyEntity As Boolean = false)
        Dim i As Integer
		Dim idx As Integer
		Dim lastpos As Integer
		Dim nextpos As Integer
		Dim length As Integer
		Dim slength As Integer

		If result Is Nothing Then
			result = New vector(Of String)
		Else
			result.clear()
		End If

		If isEmptyString(seperator) Then
			result.push_back(str)
		Else
			lastpos = 0
			length = strlen(str)
			slength = strlen(seperator)
			Do While lastpos <= length
				nextpos = length
				For idx = 0 To slength - 1
					' The nearest occurrence among all separator characters ends the entity.
					i = str.IndexOf(seperator(idx), lastpos)
					If i < nextpos And i <> -1 Then
						nextpos = i
					End If
				Next

				If (Not ignoreEmptyEntity) Or nextpos - lastpos > 0 Then
					result.push_back(strmid(str, lastpos, nextpos - lastpos))
				End If

				lastpos = nextpos + 1
			Loop
		End If

		result.freeMemory()
    End Sub

    Function fixFilterSet(ByRef filterSet As vector(Of String), ByRef name As String, 
        Optional ByVal careCase As Boolean = False) As Boolean
    return stringFilter.stringfilter.fixFilterList(filterSet, name, careCase)
    End Function
    
    Function fixFilter(ByRef filter As String, ByRef name As String,
                                    Optional ByVal careCase As Boolean = False) As Boolean
    Dim result As Boolean = False
    Dim fixRes As Integer 
    
    fixRes = stringFilter.stringfilter.fixFilter(filter, name, careCase)
    ' When no filter decides, an exclude filter ("-…") lets the name pass and any other filter
    ' rejects it. The filter must not be empty, since filter(0) is read.
    If fixRes = fixUndertermind
        If filter(0) = cutSign
            result = true
        Else
            result = false
        end if
    Else
        result = (fixRes = fixTrue)
    End If
    
    return result
    End Function
End Module

Namespace stringFilter
''' <summary>
''' Filter syntax: a leading "-" excludes and an optional leading "+" includes. "*" matches any run
''' of characters and "?" matches exactly one.
''' </summary>
Public Module stringfilter
Public Const fixTrue As Integer = 1
Public Const fixFalse As Integer = 2
Public Const fixUndertermind As Integer = 0
Public Const cutSign As Char = "-"
Public Const addSign As Char = "+"
Public Const multiCharSign As Char = "*"
Public Const singleCharSign As Char = "?"
   '/*
    '* mat* ch name
    '* use _filter match the _name
    '*/
    Public Function fixFilterList(ByRef filterSet As vector(Of String), ByRef name As String, 
        Optional ByVal careCase As Boolean = False) As Boolean
    Dim idx As Integer
    Dim res As Integer
    Dim result As Boolean = False

    ' Filters apply in order and the last one that decides wins. {"*.txt","-a*"} rejects "a.txt"
    ' and accepts "b.txt". A name no filter decides is rejected.
    For idx = 0 To filterSet.size() - 1
        res = fixFilter(filterSet.data(idx), name, careCase)
        If res = fixFalse
            result = false
        Else If res = fixTrue
            result = true
        End If
    Next

    Return result
    End Function

    ''' <summary>
    ''' Matches the whole name. careCase False compares both sides with Char.ToLower.
    ''' </summary>
    Function fixFilterLite(ByVal defination As String, ByVal name As String, Optional ByVal careCase As Boolean = False) As Boolean
    Dim length As Integer 
    Dim mlength As  Integer
    Dim didx As Integer = 0
    Dim nidx As Integer = 0
    Dim matched As Boolean

    length = strlen(defination)
    mlength = strlen(name)

    '    ' /*
    '    ' * A sequence of characters exists in both defination and name
    '    ' * 
    '    ' * characters in the sequence which is not corresponding to each other is single char
    '    ' * 
    '    ' * otherwise single char correspond to any char, and multichar correspond to sameSignChar characters
    '    ' * 
    '    ' *      *\?-09??? "ABC1234567XYZA123"
    '    ' *      ----A----| |--B--| |-C-| |D|
    '    ' * /
    defination = defination & Chr(0)
    name = name & Chr(0)
    Do While didx < length And nidx < mlength
        If defination(didx) = multiCharSign Then
            Do While ((didx < length) AndAlso (defination(didx) = multiCharSign))
                didx = didx + 1
            Loop

            matched = False
            ' Backtracks: each later occurrence of the character after "*" is tried until the rest
            ' of the pattern matches.
            Do While ((matched = False) AndAlso (nidx <= mlength))
                ' A "?" after "*" stands for any character of name.
                If careCase Then
                    Do While nidx <= mlength AndAlso name(nidx) <> defination(didx) AndAlso defination(didx) <> singleCharSign
                        nidx = nidx + 1
                    Loop

                    nidx = nidx + 1
                Else
                    Do While nidx <= mlength AndAlso Char.ToLower(name(nidx)) <> Char.ToLower(defination(didx)) AndAlso defination(didx) <> singleCharSign
                        nidx = nidx + 1
                    Loop

                    nidx = nidx + 1
                End If

                ' nidx has already stepped past the found character, so nidx - 1 starts the
                ' recursion on it.
                matched = fixFilterLite(defination.Substring(didx), name.Substring(nidx - 1), careCase)
            Loop

            If matched Then
                ' /*
                ' * found earliest match, so boundary of multi char sequence is fair to longest char
                ' */
                didx = length
                nidx = mlength
            End If

            Exit Do
        ElseIf defination(didx) = singleCharSign Then
            didx = didx + 1
            nidx = nidx + 1
        ElseIf ((careCase = True) And defination(didx) = name(nidx)) Or
            ((careCase = False) And Char.ToLower(defination(didx)) = Char.ToLower(name(nidx))) Then
           
            didx = didx + 1
            nidx = nidx + 1
        Else
            Exit Do
        End If
    Loop

    ' A "*" left at the end of the pattern matches no characters.
    Do While didx < length AndAlso defination(didx) = multiCharSign
        didx = didx + 1
    Loop

    ' Anything left unconsumed on either side fails: "ab" does not match "abc".
    If didx < length Or nidx < mlength Then
        return false
    End If

    return true
    End Function

    Function fixFilter(ByRef defination As String, ByRef name As String, Optional ByVal careCase As Boolean = False) As Integer
    Dim didx As Integer
    Dim matched As Boolean
    ' A "-" filter never yields fixTrue, and any other filter never yields fixFalse.
    If defination(0) = cutSign Then
        matched = fixFilterLite(defination.Substring(1), name, careCase)
        If matched
            return fixFalse
        Else
            return fixUndertermind
        End If
    Else
        didx = 0
        If defination(0) = addSign Then
            didx = 1
        End If
        matched = fixFilterLite(defination.Substring(didx), name, careCase)
        If matched
            return fixTrue
        Else
            return fixUndertermind
        End If
    End If
    End Function
End Module
End Namespace
