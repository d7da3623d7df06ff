' Shared helpers turn loosely typed values from database reads and parameters into typed values.
' When the input is Nothing or won't convert, they substitute a fixed default (0, an empty string,
' 1 Jan 1900 or Guid.Empty) instead of throwing. CleanInteger and RoundMoney build on CleanNumber.
Option Strict On
Option Explicit On

Public Class clsMiscClasses

    'Prevent DB Errors from NULL inputs
    Public Shared Sub RemoveNullFromParameters(ByRef cmd As SqlClient.SqlCommand)

        For Each p As SqlClient.SqlParameter In cmd.Parameters
            If p.SqlDbType = SqlDbType.VarChar Then
                ' Only VarChar parameters whose Value is Nothing are changed, and parameters of
                ' any other type keep Nothing.
                If p.Value Is Nothing Then p.Value = ""
            End If
        Next p

    End Sub

    Public Shared Function CleanNumber(ByVal o As Object) As Decimal
        If o Is Nothing Then Return 0
        If IsDBNull(o) Then Return 0

        Dim d As Decimal
        Try
            ' Any failing conversion gives 0, so "abc" and a real 0 cannot be told apart.
            d = CDec(o)
        Catch ex As Exception
            d = 0
        End Try

        Return d
    End Function

    ''' <summary>
    ''' Provides a safe way of converting any integer-like value to a real integer
    ''' No checking for out-of-bounds values
    ''' </summary>
    ''' <param name="o">The value to be converted</param>
    ''' <returns>The value as an integer</returns>
    Public Shared Function CleanInteger(ByVal o As Object) As Integer
        Dim d As Decimal = CleanNumber(o)
        ' Convert.ToInt32 rounds halves to even, so 2.5 gives 2 and 3.5 gives 4. A value outside
        ' the Integer range throws OverflowException.
        Return Convert.ToInt32(d)
    End Function

    Public Shared Function RoundMoney(amount As Object) As Decimal
        ' The value 99 acts as a not-yet-loaded marker that triggers GetCurrencyDecimalPlaces.
        ' Math.Round also rounds halves to even, so 2.345 at 2 places gives 2.34.
        If modLocalSettings.CurrencyDecimalPlaces = 99 Then modLocalSettings.GetCurrencyDecimalPlaces()

        Return Math.Round(CleanNumber(amount), modLocalSettings.CurrencyDecimalPlaces)
    End Function

    Public Shared Function CleanString(ByVal p1 As Object) As String
        'Prevent type conversion from Null
        If p1 Is Nothing Then Return ""

        Dim s As String
        Try
            s = CStr(p1)
        Catch ex As Exception
            s = ""
        End Try

        Return s
    End Function

    Public Shared Function CleanDate(ByVal p1 As Object) As Date
        ' DBNull is not Nothing, so it reaches CDate, throws and ends as 1900-01-01 through the
        ' Catch.
        Dim dt As New Date(1900, 1, 1)

        If p1 Is Nothing Then
            Return New Date(1900, 1, 1)
        End If

        Try
            dt = CDate(p1)
        Catch ex As Exception
            dt = New Date(1900, 1, 1)
        End Try

        Return dt
    End Function

    Public Shared Function CleanGuid(ByVal p1 As Object) As Guid
        If p1 Is Nothing Then
            Return Guid.Empty
        End If

        Dim g As Guid
        Try
            ' CType from Object only unboxes an actual Guid. A Guid held as a string throws here
            ' and gives Guid.Empty.
            g = CType(p1, Guid)
        Catch ex As Exception
            g = Guid.Empty
        End Try

        Return g
    End Function
End Class
