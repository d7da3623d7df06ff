Imports DAL
Imports Xunit

''' <summary>
''' The conversions and text rules that the models and the service rest on.
''' </summary>
Public Class DalRulesTests
    <Fact>
    Public Sub CleanTurnsAnyValueIntoItsTypeOrTheDefault()
        ' CleanString gives "" for Nothing and the given default for DBNull. It trims both ends
        ' unless noTrim is set.
        Assert.Equal("", Clean.CleanString(Nothing))
        Assert.Equal("none", Clean.CleanString(DBNull.Value, "none"))
        Assert.Equal("a b", Clean.CleanString("  a b "))
        Assert.Equal(" a ", Clean.CleanString(" a ", "", noTrim:=True))

        Dim g = Guid.NewGuid
        ' CleanGuid parses upper-case text and unwraps a nullable Guid. It yields Guid.Empty for
        ' unparseable text and for DBNull.
        Assert.Equal(g, Clean.CleanGuid(g.ToString.ToUpper))
        Assert.Equal(g, Clean.CleanGuid(New Guid?(g)))
        Assert.Equal(Guid.Empty, Clean.CleanGuid("not a guid"))
        Assert.Equal(Guid.Empty, Clean.CleanGuid(DBNull.Value))

        ' Unparseable text and dates before 1753 both become 1/1/1753. Given the two further
        ' dates, 6/1/2030 lies past 1/1/2029 and the result is 1/1/2000.
        Assert.Equal(#3/4/2024#, Clean.CleanDate("2024-03-04"))
        Assert.Equal(#1/1/1753#, Clean.CleanDate("soon"))
        Assert.Equal(#1/1/1753#, Clean.CleanDate(#1/1/1600#))
        Assert.Equal(#1/1/2000#, Clean.CleanDate(#6/1/2030#, #1/1/2000#, #1/1/2029#))

        ' "12,5x" does not parse and gives 0. CleanNumberInteger turns 3.2 into 3 and DBNull into
        ' 0. CleanNumberLong gives 0 for Decimal.MaxValue, which does not fit in a Long.
        Assert.Equal(12.5D, Clean.CleanNumber("12.5"))
        Assert.Equal(0D, Clean.CleanNumber("12,5x"))
        Assert.Equal(3, Clean.CleanNumberInteger(3.2))
        Assert.Equal(0, Clean.CleanNumberInteger(DBNull.Value))
        Assert.Equal(0L, Clean.CleanNumberLong(Decimal.MaxValue))
        Assert.Equal(1234L, Clean.CleanNumberLong(New Long?(1234)))

        ' "Yes" and 1 read as True. "0" reads as False even with a True default, while unreadable
        ' text such as "maybe" falls back to that default.
        Assert.True(Clean.CleanBoolean("Yes"))
        Assert.True(Clean.CleanBoolean(1))
        Assert.False(Clean.CleanBoolean("0", True))
        Assert.True(Clean.CleanBoolean("maybe", True))
        Assert.True(Clean.CleanBoolean(New Boolean?(True)))

        ' U+0001 and the lone high surrogate U+D800 are dropped, but a full surrogate pair, the
        ' emoji, is kept. Vertical tab U+000B fails the XML check, while tab passes.
        Assert.Equal("ab😀", Clean.CleanForXml("a" & ChrW(1) & "b😀" & ChrW(&HD800)))
        Assert.False(Clean.IsValidForXml("x" & ChrW(&HB)))
        Assert.True(Clean.IsValidForXml("tab" & vbTab & "ok"))

        ' TrimString trims the leading space before cutting to 3 characters. With an ellipsis, a
        ' limit of 4 keeps 3 characters plus "…", and a string already at the limit is unchanged.
        Assert.Equal("", Clean.TrimString(Nothing, 3))
        Assert.Equal("abc", Clean.TrimString(" abcdef", 3))
        Assert.Equal("abc…", Clean.TrimStringWithEllipsis("abcdef", 4))
        Assert.Equal("abcd", Clean.TrimStringWithEllipsis("abcd", 4))

        ' Surrounding spaces are tolerated. A domain without a dot, as in jo@clinic, a space in
        ' the address, and Nothing are all rejected.
        Assert.True(Clean.IsValidEmail(" jo@clinic.example "))
        Assert.False(Clean.IsValidEmail("jo@clinic"))
        Assert.False(Clean.IsValidEmail("jo clinic@x.example"))
        Assert.False(Clean.IsValidEmail(Nothing))
    End Sub

    <Fact>
    Public Sub StringProcessingShapesTextForColumnsAndMessages()
        ' With True, MyTrim keeps the last four characters. Otherwise it trims and keeps the first
        ' 2. Passing False, False keeps the leading spaces, and Nothing gives "".
        Assert.Equal("1111", StringProcessing.MyTrim("4111 1111 1111 1111", 4, True))
        Assert.Equal("ab", StringProcessing.MyTrim("  abc ", 2))
        Assert.Equal("  a", StringProcessing.MyTrim("  abc", 3, False, False))
        Assert.Equal("", StringProcessing.MyTrim(Nothing))

        ' MyAppend joins with a space by default and drops a blank or Nothing part together with
        ' its separator. With a limit of 4, "a; bcd" is cut to "a; b".
        Assert.Equal("Jo Smith", StringProcessing.MyAppend("Jo", "Smith"))
        Assert.Equal("Smith", StringProcessing.MyAppend(" ", "Smith"))
        Assert.Equal("Jo", StringProcessing.MyAppend("Jo", Nothing, "; "))
        Assert.Equal("a; b", StringProcessing.MyAppend("a", "bcd", "; ", 4))

        Dim list = "late;unpaid"
        ' The list is changed in place. "unpaid" is already present and is not added again, while
        ' "no card" is appended.
        StringProcessing.AddStringToDelimtedList("unpaid", list, ";", 200)
        StringProcessing.AddStringToDelimtedList("no card", list, ";", 200)
        Assert.Equal("late;unpaid;no card", list)
        ' With a limit of 10, "late;unpaid;no card;overdue" is cut to its first 10 characters,
        ' "late;unpai".
        StringProcessing.AddStringToDelimtedList("overdue", list, ";", 10)
        Assert.Equal("late;unpai", list)

        ' An "s" is added for every count but 1, zero included.
        Assert.Equal("1 attempt", StringProcessing.PluralizeAsRequired(1, "attempt"))
        Assert.Equal("0 attempts", StringProcessing.PluralizeAsRequired(0, "attempt"))
        ' A space goes in before each capital that starts a word. A run of capitals such as HTTP
        ' stays joined to the next word unless the second argument is True.
        Assert.Equal("Insufficient Funds", StringProcessing.AddSpacesToPascalCase("InsufficientFunds"))
        Assert.Equal("HTTPError", StringProcessing.AddSpacesToPascalCase("HTTPError"))
        Assert.Equal("HTTP Error", StringProcessing.AddSpacesToPascalCase("HTTPError", True))
        Assert.Equal("get-session", StringProcessing.ToKebabCase("GetSession"))
        Assert.Equal("Jo Smith", StringProcessing.ToLetters("Jo3 Smith!", True))
        Assert.Equal("JoSmith3", StringProcessing.ToLettersAndNumbers("Jo Smith-3"))
        Assert.Equal("4111", StringProcessing.ToDigitsOnly("41-1 1"))
        ' All but the last 4 characters become "*", and a string no longer than 4 is returned as
        ' is.
        Assert.Equal("****cdef", StringProcessing.ObfuscateText("abcdcdef", 4))
        Assert.Equal("ab", StringProcessing.ObfuscateText("ab", 4))
        Assert.Equal("Sent", StringProcessing.Capitalize("sent"))
    End Sub
End Class
