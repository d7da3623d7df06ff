''' <summary>
''' Holds one patient's membership billing details, read from either a patient row or a
''' care-programme row, with the programme id passed in separately. GetErrors lists each missing or
''' invalid field, and IsValid is true only when that list is empty.
''' </summary>
Public Class Membership
    Property PatientId As Guid
    Property PcpId As Guid
    Property BankAccountId As Guid
    Property MembershipFee As Decimal
    Property MembershipFrequency As String
    Property MembershipNextPayDate As Date

    Sub New(drPcpOrPatient As DataRow, pcpId As Guid)
        PatientId = CleanGuid(drPcpOrPatient("PatientID"))
        Me.PcpId = pcpId
        BankAccountId = DAL.Clean.CleanGuid(drPcpOrPatient("BankAccountID"))
        MembershipFee = DAL.Clean.CleanNumber(drPcpOrPatient("MembershipFee"))
        MembershipFrequency = DAL.Clean.CleanString(drPcpOrPatient("MembershipFrequency"), "", False)
        ' The bounds passed to CleanDate match the SQL Server datetime range.
        MembershipNextPayDate = DAL.Clean.CleanDate(drPcpOrPatient("MembershipNextPayDate"), #1/1/1753#, #12/31/9999#)
    End Sub

    Function IsValid() As Boolean
        Return GetErrors.Count = 0
    End Function

    Function GetErrors() As List(Of String)
        Dim result As New List(Of String)
        If PatientId = Guid.Empty Then result.Add("Patient is not set")
        If BankAccountId = Guid.Empty Then result.Add("Bank Account is not set")
        If MembershipFee <= 0 Then result.Add($"Membership fee is {MembershipFee} :(")
        If String.IsNullOrWhiteSpace(MembershipFrequency) Then result.Add("Membership Frequency is not set")
        ' Nothing here is Date's default value, Date.MinValue.
        If MembershipNextPayDate = Nothing Then result.Add("Membership NextPayDate is not set")
        Return result
    End Function
End Class
