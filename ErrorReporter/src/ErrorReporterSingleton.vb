''' <summary>
''' One ErrorReporter for the process. Initialize names the product; GetInstance returns the
''' reporter, making one for the running program when nothing initialised it.
''' </summary>
Public Class ErrorReporterSingleton
    Private Shared ReadOnly _sync As New Object
    Private Shared _instance As ErrorReporter

    Public Shared Sub Initialize(productName As String, productVersion As String)
        SyncLock _sync
            _instance = New ErrorReporter(productName, productVersion)
        End SyncLock
    End Sub

    Public Shared Function GetInstance() As ErrorReporter
        SyncLock _sync
            If _instance Is Nothing Then
                Dim an = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetCallingAssembly()).GetName()
                _instance = New ErrorReporter(an.Name, an.Version.ToString())
            End If
            Return _instance
        End SyncLock
    End Function
End Class
