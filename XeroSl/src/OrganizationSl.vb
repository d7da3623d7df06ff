' Fetches the organisations available to an access token in one blocking, rate-limited call and
' maps each to an item holding its id, name and tax number.
Imports Xero.NetStandard.OAuth2.Api

Public Class OrganizationSl
    ' Um, maybe this should be 'Organisation'....
    Public Class OrganizationItem
        Public Property Id As Guid
        Public Property Name As String
        Public Property TaxNumber As String
        Public Sub New(xOrg As Xero.NetStandard.OAuth2.Model.Accounting.Organisation)
            ' Value requires OrganisationID to be set; an organisation without one would throw
            ' here.
            Id = xOrg.OrganisationID.Value
            Name = xOrg.Name
            TaxNumber = xOrg.TaxNumber
        End Sub
    End Class
    Public Shared Function GetOrganizations(token As String) As List(Of OrganizationItem)
        Dim xeroApi = New AccountingApi()
        Dim orgList = AsyncHelper.RunSync(Function() xeroApi.GetOrganisationsAsync(token, ""))
        Return (From xOrg In orgList._Organisations
                Select New OrganizationItem(xOrg)).ToList()
    End Function
End Class
