Imports DAL

''' <summary>
''' One-time start shared by the tests that use the database: DAL connects the way the service
''' does, from ixmenex.json beside DAL.dll, and the file cache opens on the practice's data
''' storage path.
''' </summary>
Friend Module TestDb
    Private ReadOnly Started As New Lazy(Of Boolean)(Function()
                                                         SqlUsers.Connection.InitializeMasterConnection()
                                                         FileUtils.InitDsp()
                                                         Return True
                                                     End Function)

    Friend Sub Connect()
        Dim unused = Started.Value
    End Sub

    ''' <summary>A command with its parameters, for the tests' own checks on the database.</summary>
    Friend Function Cmd(sql As String, ParamArray nameValues() As Object) As SqlClient.SqlCommand
        Dim c As New SqlClient.SqlCommand(sql)
        For i = 0 To nameValues.Length - 1 Step 2
            c.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
        Next
        Return c
    End Function
End Module
