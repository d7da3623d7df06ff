Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports DAL

''' <summary>
''' Expands the short codes of a named dictionary in free text: each code that stands as a whole word is replaced
''' by its long text. Dictionaries holds the dictionaries (DictionaryID, Name) and DictionaryItems their entries
''' (DictionaryID, ShortString, LongString).
''' </summary>
Public Class DictionaryParser

    ''' <summary>
    ''' Guid.Empty when no dictionary has that name.
    ''' </summary>
    Public Function GetDictionaryId(dictionaryName As String) As Guid
        Using cmd As New SqlCommand("SELECT TOP 1 DictionaryID FROM Dictionaries WHERE Name = @Name")
            cmd.Parameters.AddWithValue("@Name", If(dictionaryName, ""))
            Return Clean.CleanGuid(DatabaseUtils.ExecuteScalar(cmd))
        End Using
    End Function

    ''' <summary>
    ''' Codes are matched case-sensitively, longest first. Text with no known code comes back unchanged.
    ''' </summary>
    Public Function ParseShortString(text As String, dictionaryId As Guid) As String
        If String.IsNullOrEmpty(text) OrElse dictionaryId = Guid.Empty Then Return text

        Dim items As New Dictionary(Of String, String)
        Using cmd As New SqlCommand("SELECT ShortString, LongString FROM DictionaryItems WHERE DictionaryID = @DictionaryID")
            cmd.Parameters.AddWithValue("@DictionaryID", dictionaryId)
            For Each row As DataRow In DatabaseUtils.GetDataTable(cmd).Rows
                Dim code = Clean.CleanString(row("ShortString"), "", False).Trim
                If code <> "" Then items(code) = Clean.CleanString(row("LongString"), "", False)
            Next
        End Using
        If items.Count = 0 Then Return text

        Dim codes = items.Keys.OrderByDescending(Function(k) k.Length).Select(Function(k) Regex.Escape(k))
        Return Regex.Replace(text, $"(?<!\w)({String.Join("|", codes)})(?!\w)", Function(m) items(m.Value))
    End Function
End Class
