Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace Models
''' <summary>
''' The practice's settings: the single row of SystemSettings, which has no id column.
''' </summary>
<TableName("SystemSettings")>
Public Class SystemSettings
    Inherits ObjectCrud(Of SystemSettings)

    Private Const TableName As String = "SystemSettings"
    Private Shared ReadOnly _cache As New Cache(Of SystemSettings)

    ''' <summary>
    ''' The prefix of a payment number, which also names the payment method
    ''' (PaymentMethod.GetOneByPrefixName).
    ''' </summary>
    Public Enum PaymentPrefixes
        EFT
        HIC
        PRE
        ZER
        CHO
        WRI
        STR
        TRA
        Payment
        AlphaPayCheckout
        AlphaPayFullScreen
    End Enum

    Public Sub New()
        MyBase.New(TableName)
    End Sub

    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    ''' <summary>
    ''' Loads the row; withData is there to tell this from New().
    ''' </summary>
    Public Sub New(withData As Boolean)
        MyBase.New(TableName)
        ParseDr(DatabaseUtils.GetDataRow("SELECT TOP(1) * FROM SystemSettings"), Me)
    End Sub

    ''' <summary>
    ''' The row, read again once the cached copy is maxAgeSec seconds old.
    ''' </summary>
    Public Shared Function GetCachedSystemSettings(Optional maxAgeSec As Integer = 10) As SystemSettings
        Dim ro = _cache.GetObject(TableName, maxAgeSec, False)
        If ro.InCache Then Return ro.Value
        Dim ss As New SystemSettings(True)
        _cache.SetObject(TableName, ss)
        Return ss
    End Function

    ''' <summary>
    ''' The next number of the practice-wide payment sequence, with the prefix in front: "ZER124".
    ''' The increment and the read run in one transaction, so two callers never get the same number.
    ''' </summary>
    Public Shared Function GetNextPaymentNo(prefix As PaymentPrefixes) As String
        Dim n = DatabaseUtils.ExecuteScalar("SET XACT_ABORT ON; BEGIN TRAN; UPDATE SystemSettings SET LastPaymentNo = ISNULL(LastPaymentNo, 0) + 1; SELECT LastPaymentNo FROM SystemSettings; COMMIT TRAN;")
        Return $"{prefix}{Clean.CleanNumberLong(n)}"
    End Function

    ''' <summary>
    ''' Writes the changed fields to the one row, with no WHERE clause since the table has no id
    ''' column.
    ''' </summary>
    Public Overrides Sub Save(Optional ignoreRendavioFields As Boolean = True)
        Dim fields = GetChangedFields()
        If DatabaseUtils.TolerateMissingColumns Then
            Dim cols = DatabaseUtils.GetTableColumns(TableName)
            If cols.Count > 0 Then fields = fields.Where(Function(f) cols.Contains(f)).ToList()
        End If
        If fields.Count > 0 Then
            Dim cmd As New SqlCommand
            For Each f In fields
                Dim v As Object = CallByName(Me, f, CallType.Get)
                If v Is Nothing OrElse (TypeOf v Is Date AndAlso CDate(v) < SqlDateTime.MinValue.Value) Then v = DBNull.Value
                If TypeOf v Is String Then v = Clean.CleanForXml(v)
                cmd.Parameters.AddWithValue($"@{f}", v)
            Next
            cmd.CommandText = $"UPDATE SystemSettings SET {String.Join(", ", fields.Select(Function(f) $"[{f}] = @{f}"))}"
            DatabaseUtils.ExecuteNonQuery(cmd)
        End If
        SetOriginal(DirectCast(Clone(), SystemSettings))
    End Sub

    Public Property PracticeID As Guid
    Public Property PracticeName As String
    Public Property PracticeAddress As String
    Public Property PracticeEmail As String
    Public Property PracticeFax As String
    Public Property PracticeTelephone As String
    Public Property PracticeWeb As String
    Public Property PhoneCountryCode As String
    Public Property DataStoragePath As String
    Public Property AwsId As String
    Public Property AwsSecret As String
    Public Property AwsRegion As String
    Public Property AwsBucket As String
    Public Property ModifiedUtcLogo As Date
    Public Property AppBookInterval As Integer
    Public Property CallingInterval As Integer
    Public Property CurrencyDecimalPlaces As Integer
    Public Property GST As Decimal
    Public Property StateTaxRate As Decimal
    Public Property EncryptedStatus As String
    Public Property EncryptedDateOfStatus As String
    Public Property EncryptedCheckDate As String
    Public Property SLModule As String
    Public Property Version As Integer
    Public Property UnpackedVersion As String
    Public Property SmtpServerTransID As Guid
    Public Property SmsSmtpServer As String
    Public Property CCEmailandSMS As Boolean
    Public Property SMSProvider As String
    Public Property SmsServerType As String
    Public Property SMSSignature As String
    Public Property RendavioApiKey As String
    Public Property ZTMaximumAttempts As Integer
    Public Property ZTRetryInverval As Integer
    Public Property ZTTransFrequency As Integer
    Public Property ZTCreditCardExpiryNotification As Integer
    Public Property ZtUseRetries As Boolean
End Class
End Namespace
