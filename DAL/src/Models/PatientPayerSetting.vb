' Keeps one settings row for each combination of patient, bank account and payment provider type,
' with the provider's settings held as a JSON string. GetOrCreateOne finds that row, or saves an
' empty one. GetJson and SaveJson convert the Json column to and from a type the caller chooses,
' and SaveJson writes to the database immediately.
Imports System.Data.SqlClient

Namespace Models
    <TableName("PatientPayerSettings")>
    Public Class PatientPayerSetting
        Inherits ObjectCrud(Of PatientPayerSetting)

        ''' <summary>
        ''' This is declared Shared As Object rather than Const, so each use converts it with CStr.
        ''' </summary>
        Public Shared TableName As Object = "PatientPayerSettings"

        Public Sub New(dr As Object)
            MyBase.New(dr, CStr(TableName))
        End Sub

        Public Sub New()
            MyBase.New(CStr(TableName))
            PatientPayerSettingID = Guid.NewGuid
        End Sub

        Public Enum PatientPayerTypes
            stripe = 0
            eWay = 1
        End Enum

        Public Shared Function GetOrCreateOne(patientId As Guid, bankAccountId As Guid, type As PatientPayerTypes) As PatientPayerSetting
            Dim where = $"PatientID = '{patientId}' AND BankAccountID = '{bankAccountId}' AND Type = '{type}'"
            Dim one = Lists(Of PatientPayerSetting).GetOne(CStr(TableName), where, Nothing)
            If one Is Nothing Then
                one = New PatientPayerSetting
                With one
                    .PatientID = patientId
                    .BankAccountID = bankAccountId
                    .Type = type.ToString
                    .Json = Nothing
                    ' The new row is saved at once with no JSON, so GetJson on it returns a fresh
                    ' T until SaveJson is called.
                    .Save()
                End With
            End If
            Return one
        End Function

        ''' <summary>
        ''' The payer's settings kept as JSON in this row; new, empty ones when the row has none.
        ''' </summary>
        Public Function GetJson(Of T As New)() As T
            Return If(String.IsNullOrEmpty(Json), New T, Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(Json))
        End Function

        Public Sub SaveJson(settings As Object)
            Json = Newtonsoft.Json.JsonConvert.SerializeObject(settings)
            Save()
        End Sub

        Public Property PatientPayerSettingID As Guid
        Public Property PatientID As Guid
        Public Property BankAccountID As Guid
        Public Property Type As String
        Public Property Json As String

    End Class
End Namespace
