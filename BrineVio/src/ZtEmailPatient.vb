' Builds, from one NeedsToPay record, the details a patient payment email needs. These are the
' patient's contacts, card holder, number and expiry, and the amount due, plus practice details
' from local settings. It also reads the payee account's name and email from BankAccounts and the
' patient's full name from Patients. The constructor does all loading through LoadItem, so an
' instance is complete once created. Query failures are reported through ErrorSender and leave the
' affected fields at their empty defaults.
Imports System.Data.SqlClient
Imports DAL.Clean
Imports DAL.DatabaseUtils
Imports Encryption.Encryption

Public Class ZtEmailPatient
    Private _patientId As Guid
    Private _mobilePhone As String = ""
    Private _patientEmail As String = ""
    Private _ccHolderName As String = ""
    Private _ccNumber As String = ""
    Private _ccExpiryDate As String = ""
    Private _pendingAmount As Double = 0
    Private _practiceName As String = ""
    Private _practiceAddress As String = ""
    Private _practiceEmail As String = ""
    Private _practicePhone As String = ""
    Private _doctorName As String = ""
    Private _doctorEmail As String = ""
    Private _ztEmail As String = ""
    Private _ztAccountName As String = ""
    ''' <summary>
    ''' Unlike the other values, this is a public field; it stays "" when the patient row is missing
    ''' or its query fails.
    ''' </summary>
    Public PatientName As String = ""

    Public Property PatientId() As Guid
        Get
            Return _patientId
        End Get
        Set(ByVal value As Guid)
            _patientId = value
        End Set
    End Property
    ''' <summary>
    ''' Like every string property here, the getter turns a Nothing assigned through the setter into
    ''' "", so callers never receive null.
    ''' </summary>
    Public Property MobilePhone() As String
        Get
            Return If(_mobilePhone, "")
        End Get
        Set(ByVal value As String)
            _mobilePhone = value
        End Set
    End Property
    Public Property PatientEmail() As String
        Get
            Return If(_patientEmail, "")
        End Get
        Set(ByVal value As String)
            _patientEmail = value
        End Set
    End Property
    Public Property CcHolderName() As String
        Get
            Return If(_ccHolderName, "")
        End Get
        Set(ByVal value As String)
            _ccHolderName = value
        End Set
    End Property
    Public Property CcNumber() As String
        Get
            Return If(_ccNumber, "")
        End Get
        Set(ByVal value As String)
            _ccNumber = value
        End Set
    End Property
    Public Property CcExpiryDate() As String
        Get
            Return If(_ccExpiryDate, "")
        End Get
        Set(ByVal value As String)
            _ccExpiryDate = value
        End Set
    End Property
    Public Property PendingAmount() As Double
        Get
            Return _pendingAmount
        End Get
        Set(ByVal value As Double)
            _pendingAmount = value
        End Set
    End Property
    Public Property PracticeName() As String
        Get
            Return If(_practiceName, "")
        End Get
        Set(ByVal value As String)
            _practiceName = value
        End Set
    End Property
    Public Property PracticeAddress() As String
        Get
            Return If(_practiceAddress, "")
        End Get
        Set(ByVal value As String)
            _practiceAddress = value
        End Set
    End Property
    Public Property PracticeEmail() As String
        Get
            Return If(_practiceEmail, "")
        End Get
        Set(ByVal value As String)
            _practiceEmail = value
        End Set
    End Property
    Public Property PracticePhone() As String
        Get
            Return If(_practicePhone, "")
        End Get
        Set(ByVal value As String)
            _practicePhone = value
        End Set
    End Property
    Public Property DoctorName() As String
        Get
            Return If(_doctorName, "")
        End Get
        Set(ByVal value As String)
            _doctorName = value
        End Set
    End Property
    Public Property DoctorEmail() As String
        Get
            Return If(_doctorEmail, "")
        End Get
        Set(ByVal value As String)
            _doctorEmail = value
        End Set
    End Property
    Public Property ZtAccountName() As String
        Get
            Return If(_ztAccountName, "")
        End Get
        Set(ByVal value As String)
            _ztAccountName = value
        End Set
    End Property
    Public Property ZtEmail() As String
        Get
            Return If(_ztEmail, "")
        End Get
        Set(ByVal value As String)
            _ztEmail = value
        End Set
    End Property

    Public Sub New(ntp As DAL.Models.NeedsToPay)
        LoadItem(ntp)
    End Sub

    Private Sub LoadItem(ntp As DAL.Models.NeedsToPay)
        ' A Nothing record leaves every field at its initializer, with PatientId as Guid.Empty and
        ' no database access.
        If (ntp Is Nothing) Then
            Return
        End If
        _patientId = ntp.PatientID
        _ccHolderName = ntp.CCHolderName
        _patientEmail = ntp.PatientEmail
        _mobilePhone = ntp.PatientMobilePhone
        ' The stored card number is either plain digits or an encoded string.
        _ccNumber = CleanString(ntp.CCNumber, "", False)
        ' A non-numeric, non-blank value is passed through TripleDesDecode; an all-digit or blank
        ' value is kept as read.
        If Not IsNumeric(_ccNumber) AndAlso _ccNumber.Trim <> "" Then
            _ccNumber = TripleDesDecode(_ccNumber)
        End If
        ' Builds day 01, then month, then year with no padding, so month "7" and year "26" give
        ' "01/7/26", and blank parts give "01//".
        _ccExpiryDate = "01/" & CleanString(ntp.CCExpiryMonth, "", False) + "/" + CleanString(ntp.CCExpiryYear, "", False)
        _pendingAmount = clsMiscClasses.RoundMoney(ntp.Amount)
        ' Practice details come from local settings rather than from the NeedsToPay record.
        _practiceName = modLocalSettings.PracticeName
        _practiceAddress = modLocalSettings.PracticeAddress
        _practiceEmail = modLocalSettings.PracticeEmail
        _practicePhone = PracticeTelephone

        ' Both queries share one connection; SqlDataAdapter.Fill opens a closed connection itself
        ' and closes it again afterwards.
        Using objConn As New SqlConnection(GetConnectionString(False))

            ' Each lookup has its own Try, so a failed bank-account query does not prevent the
            ' patient-name query.
            Try
                Dim da As New SqlDataAdapter("SELECT AccountName, ZTEmail, AccountType, PPReceiverEmail FROM BankAccounts " &
                                             "WHERE BankAccountID = @BankAccountID", objConn)

                da.SelectCommand.Parameters.Add("@BankAccountID", SqlDbType.UniqueIdentifier).Value = ntp.ZTPaymentAccount

                Dim dt As New DataTable
                da.Fill(dt)

                ' Only the first matching row is used; with no row, the account name and email
                ' both stay "".
                If dt.Rows.Count > 0 Then
                    Dim dr As DataRow = dt.Rows(0)
                    _ztAccountName = CleanString(dr("AccountName"), "", False)

                    ' The account type selects which column supplies the email: "Bank" uses
                    ' ZTEmail and "PayPal" uses PPReceiverEmail. Any other type still sets the
                    ' account name but leaves the email "".
                    Select Case CleanString(dr("AccountType"), "", False)
                        Case "Bank"
                            _ztEmail = CleanString(dr("ZTEmail"), "", False)
                        Case "PayPal"
                            _ztEmail = CleanString(dr("PPReceiverEmail"), "", False)
                    End Select
                End If

            Catch ex As Exception
                ' The error report carries the NeedstoPayID for context, and loading then
                ' continues with the patient-name query.
                ErrorSender.SendError("Patients - LoadItem BankAccount", ex, {String.Format("ntp: {0}", ntp.NeedstoPayID)})
            End Try

            Try
                Dim da As New SqlDataAdapter("SELECT FirstName, LastName FROM Patients WHERE PatientID = @PatientID", objConn)

                da.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = ntp.PatientID

                Dim dt As New DataTable
                da.Fill(dt)

                If dt.Rows.Count() > 0 Then
                    Dim dr As DataRow = dt.Rows(0)
                    ' Joins the first and last names with a single space, so a blank first name
                    ' yields a leading space.
                    PatientName = String.Format("{0} {1}", CleanString(dr("FirstName"), "", False), CleanString(dr("LastName"), "", False))
                End If
            Catch ex As Exception
                ' On failure, PatientName keeps its "" default and the constructor still returns
                ' normally.
                ErrorSender.SendError("Patients - LoadItem PatientName", ex, {String.Format("ntp: {0}", ntp.NeedstoPayID)})
            End Try

        End Using
    End Sub

End Class
