Public Module AccountUtils
    ''' <summary>
    ''' Rounds to the practice's currency decimal places, by PrePayCalcs' rule.
    ''' </summary>
    Public Function RoundMoney(amount As Object) As Decimal
        Return New PrePayCalcs().RoundMoney(amount)
    End Function
End Module
