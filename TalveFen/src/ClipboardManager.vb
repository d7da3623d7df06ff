''' <summary>
''' Saves clipboard text for a later restore. Non-text or unreadable content saves Nothing, and
''' restoring skips empty or Nothing text and swallows clipboard errors.
''' </summary>
Public Class ClipboardManager
    Private _text As String
    Public Sub StashClipboard()
        Try
            If Clipboard.ContainsText Then
                _text = Clipboard.GetText
            Else
                _text = Nothing
            End If
        Catch
            _text = Nothing
        End Try
    End Sub
    Public Sub RestoreClipboard()
        If _text <> "" Then
            Try
                Clipboard.SetText(_text)
            Catch
            End Try
        End If
    End Sub
End Class
