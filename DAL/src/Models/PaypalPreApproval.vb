Namespace Models
''' <summary>
''' A PayPal pre-approval agreement (table PPpreApprovals, keyed by PreApprovalKey).
''' </summary>
Public Class PaypalPreApproval
    ''' <summary>
    ''' Stored by name in PPpreApprovals.Status.
    ''' </summary>
    Public Enum Statuses
        Created = 0
        Emailed = 1
        Approved = 2
        Expired = 3
        Canceled = 4
    End Enum
End Class
End Namespace
