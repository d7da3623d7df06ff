''' <summary>
''' A card as the application hands it to the gateway, and as it is kept (as JSON) on the patient.
''' </summary>
Public Class CardDetails
    Public Property Number As String
    Public Property Name As String
    Public Property ExpiryMonth As Integer
    Public Property ExpiryYear As Integer

    ''' <summary>
    ''' The number with every digit but the first four and the last four replaced by X, e.g.
    ''' "4242XXXXXXXX4242". Only digits and X are kept.
    ''' </summary>
    Public Function MaskedNumber() As String
        Dim digits = New String(If(Number, "").Where(Function(c) Char.IsDigit(c) OrElse c = "X"c).ToArray())
        If digits.Length <= 8 Then Return digits
        Return digits.Substring(0, 4) & New String("X"c, digits.Length - 8) & digits.Substring(digits.Length - 4)
    End Function
End Class
