Imports System.Text

''' <summary>
''' Text helpers for display, logging and column limits. Nothing is treated as "".
''' </summary>
Public Module StringProcessing

    ''' <summary>
    ''' Cuts s to maxLength, keeping its start, or its end when fromEnd is True:
    ''' MyTrim("4111111111111111", 4, True) gives "1111". Leading and trailing spaces are removed
    ''' first unless trimWhitespace is False.
    ''' </summary>
    Public Function MyTrim(s As String, Optional maxLength As Integer = Integer.MaxValue, Optional fromEnd As Boolean = False, Optional trimWhitespace As Boolean = True) As String
        Dim r = If(s, "")
        If trimWhitespace Then r = r.Trim()
        If r.Length <= maxLength Then Return r
        Return If(fromEnd, r.Substring(r.Length - maxLength), r.Substring(0, maxLength))
    End Function

    ''' <summary>
    ''' Joins the two with the separator only when both hold text; otherwise the one with text.
    ''' The result is cut to maxLength.
    ''' </summary>
    Public Function MyAppend(s1 As String, s2 As String, Optional separator As String = " ", Optional maxLength As Integer = Integer.MaxValue) As String
        Dim r As String
        If String.IsNullOrWhiteSpace(s1) Then
            r = If(String.IsNullOrWhiteSpace(s2), "", s2)
        ElseIf String.IsNullOrWhiteSpace(s2) Then
            r = s1
        Else
            r = s1 & separator & s2
        End If
        Return MyTrim(r, maxLength, False, False)
    End Function

    Public Function Capitalize(s As String) As String
        If String.IsNullOrEmpty(s) Then Return If(s, "")
        Return Char.ToUpper(s(0)) & s.Substring(1)
    End Function

    ''' <summary>
    ''' Adds item to the delimited list unless the list already holds it, then cuts the list to
    ''' maxLength: "a;b" with "c" gives "a;b;c".
    ''' </summary>
    Public Sub AddStringToDelimtedList(item As String, ByRef list As String, delimiter As String, maxLength As Integer)
        Dim items = If(list, "").Split({delimiter}, StringSplitOptions.RemoveEmptyEntries).Select(Function(i) i.Trim()).ToList()
        Dim newItem = If(item, "").Trim()
        If newItem <> "" AndAlso Not items.Contains(newItem) Then items.Add(newItem)
        list = MyTrim(String.Join(delimiter, items), maxLength, False, False)
    End Sub

    Private Function KeepChars(s As String, keep As Func(Of Char, Boolean)) As String
        Return New String(If(s, "").Where(keep).ToArray())
    End Function

    Public Function ToLetters(s As String, Optional keepSpaces As Boolean = False) As String
        Return KeepChars(s, Function(c) Char.IsLetter(c) OrElse (keepSpaces AndAlso c = " "c))
    End Function

    Public Function ToLettersAndNumbers(s As String, Optional keepSpaces As Boolean = False) As String
        Return KeepChars(s, Function(c) Char.IsLetterOrDigit(c) OrElse (keepSpaces AndAlso c = " "c))
    End Function

    Public Function ToDigitsOnly(s As String) As String
        Return KeepChars(s, Function(c) Char.IsDigit(c))
    End Function

    ''' <summary>
    ''' "1 minute", "0 minutes", "3 minutes".
    ''' </summary>
    Public Function PluralizeAsRequired(count As Integer, unit As String) As String
        Return $"{count} {unit}{If(Math.Abs(count) = 1, "", "s")}"
    End Function

    ''' <summary>
    ''' "InsufficientFunds" gives "Insufficient Funds". A capital after another capital starts no
    ''' new word, except with preserveAcronyms where "HTTPError" gives "HTTP Error".
    ''' </summary>
    Public Function AddSpacesToPascalCase(s As String, Optional preserveAcronyms As Boolean = False) As String
        If String.IsNullOrWhiteSpace(s) Then Return If(s, "")
        Dim sb As New StringBuilder(s.Length * 2)
        sb.Append(s(0))
        For i = 1 To s.Length - 1
            If Char.IsUpper(s(i)) AndAlso s(i - 1) <> " "c AndAlso
               (Not Char.IsUpper(s(i - 1)) OrElse
                (preserveAcronyms AndAlso i < s.Length - 1 AndAlso Char.IsLower(s(i + 1)))) Then
                sb.Append(" "c)
            End If
            sb.Append(s(i))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' "GetSession" gives "get-session".
    ''' </summary>
    Public Function ToKebabCase(s As String) As String
        Return AddSpacesToPascalCase(s).Replace(" ", "-").ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Replaces all but the last visibleChars characters with "*": ("abcdef", 2) gives "****ef".
    ''' </summary>
    Public Function ObfuscateText(s As String, visibleChars As Integer) As String
        Dim r = If(s, "")
        Dim hidden = Math.Max(r.Length - Math.Max(visibleChars, 0), 0)
        Return New String("*"c, hidden) & r.Substring(hidden)
    End Function
End Module
