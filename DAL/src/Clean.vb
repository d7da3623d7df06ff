Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Null- and DBNull-safe conversions of database and user values. Every Clean* function returns
''' its default instead of throwing when the value cannot be converted.
''' </summary>
Public Module Clean
    Private ReadOnly EmailRegex As New Regex("^[^@\s]+@[^@\s]+\.[^@\s]+$")

    Private Function IsEmpty(o As Object) As Boolean
        Return o Is Nothing OrElse TypeOf o Is DBNull
    End Function

    Public Function CleanString(o As Object, Optional defaultValue As String = "", Optional noTrim As Boolean = False) As String
        If IsEmpty(o) Then Return defaultValue
        Dim s = o.ToString()
        Return If(noTrim, s, s.Trim())
    End Function

    Public Function CleanGuid(o As Object) As Guid
        If IsEmpty(o) Then Return Guid.Empty
        If TypeOf o Is Guid Then Return DirectCast(o, Guid)
        Dim g As Guid
        If TypeOf o Is String AndAlso Guid.TryParse(DirectCast(o, String).Trim(), g) Then Return g
        Return Guid.Empty
    End Function

    ''' <summary>
    ''' A value that is not a date, or lies outside minValue..maxValue, gives minValue.
    ''' </summary>
    Public Function CleanDate(o As Object, Optional minValue As Date = #1/1/1753#, Optional maxValue As Date = #12/31/9999#) As Date
        If IsEmpty(o) Then Return minValue
        Dim d As Date
        If TypeOf o Is Date Then
            d = DirectCast(o, Date)
        ElseIf Not Date.TryParse(o.ToString(), d) Then
            Return minValue
        End If
        If d < minValue OrElse d > maxValue Then Return minValue
        Return d
    End Function

    Public Function CleanNumber(o As Object) As Decimal
        Dim d As Decimal
        If IsEmpty(o) Then Return 0D
        Try
            If TypeOf o Is String Then Return If(Decimal.TryParse(DirectCast(o, String), d), d, 0D)
            Return Convert.ToDecimal(o)
        Catch
            Return 0D
        End Try
    End Function

    Public Function CleanNumberInteger(o As Object) As Integer
        Try
            Return CInt(CleanNumber(o))
        Catch
            Return 0
        End Try
    End Function

    Public Function CleanNumberLong(o As Object) As Long
        Try
            Return CLng(CleanNumber(o))
        Catch
            Return 0L
        End Try
    End Function

    ''' <summary>
    ''' Booleans pass through, numbers are True when not zero, and the texts True/False/Yes/No/1/0
    ''' are read in any case. Anything else gives defaultValue.
    ''' </summary>
    Public Function CleanBoolean(o As Object, Optional defaultValue As Boolean = False) As Boolean
        If IsEmpty(o) Then Return defaultValue
        If TypeOf o Is Boolean Then Return DirectCast(o, Boolean)
        If TypeOf o Is String Then
            Select Case DirectCast(o, String).Trim().ToLowerInvariant()
                Case "true", "yes", "1" : Return True
                Case "false", "no", "0" : Return False
                Case Else : Return defaultValue
            End Select
        End If
        Try
            Return Convert.ToDecimal(o) <> 0D
        Catch
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Drops the characters that XML 1.0 does not allow, such as control characters and lone
    ''' surrogates.
    ''' </summary>
    Public Function CleanForXml(s As String) As String
        If s Is Nothing OrElse IsValidForXml(s) Then Return s
        Dim sb As New StringBuilder(s.Length)
        Dim i = 0
        While i < s.Length
            If i + 1 < s.Length AndAlso XmlConvert.IsXmlSurrogatePair(s(i + 1), s(i)) Then
                sb.Append(s, i, 2)
                i += 2
                Continue While
            End If
            If XmlConvert.IsXmlChar(s(i)) Then sb.Append(s(i))
            i += 1
        End While
        Return sb.ToString()
    End Function

    Public Function IsValidForXml(s As String) As Boolean
        If s Is Nothing Then Return True
        Try
            XmlConvert.VerifyXmlChars(s)
            Return True
        Catch ex As XmlException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Trimmed and cut to maxLength; Nothing gives "".
    ''' </summary>
    Public Function TrimString(s As String, maxLength As Integer) As String
        Dim r = CleanString(s)
        Return If(r.Length > maxLength, r.Substring(0, maxLength), r)
    End Function

    ''' <summary>
    ''' Like TrimString, but a cut text ends in "…" and is still no longer than maxLength.
    ''' </summary>
    Public Function TrimStringWithEllipsis(s As String, maxLength As Integer) As String
        Dim r = CleanString(s)
        If r.Length <= maxLength Then Return r
        Return r.Substring(0, Math.Max(maxLength - 1, 0)) & "…"
    End Function

    Public Function IsValidEmail(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        Return EmailRegex.IsMatch(s.Trim())
    End Function
End Module
