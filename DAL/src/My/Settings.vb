Namespace My
    ''' <summary>
    ''' DAL's settings. The connection string of DataTableWithAdapter is the process-wide one, so
    ''' both reach the same database.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Public ReadOnly Property NormevoConnectionString As String
            Get
                Return Properties.SlbeConnectionString
            End Get
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As New MySettings
    End Module
End Namespace
