Namespace Global.SqlUsers
    ''' <summary>
    ''' The programs that connect to the practice database.
    ''' </summary>
    Public Enum SlApps
        ZtPayService
    End Enum
End Namespace
