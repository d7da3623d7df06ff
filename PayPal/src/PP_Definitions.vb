' Defines the PayPal status, acknowledgement and currency codes, plus two data holders for
' pre-approval and payment results. Statuses on these holders are stored as text, not as enum
' values. A new PPpreApprovalParameters therefore reads as a failure with an empty key until a
' caller fills it in.
#Region "ENUMERATIONS"
Public Enum PPPreAuthStatus
    Created = 0
    Emailed = 1
    Approved = 2
    Expired = 3
    Canceled = 4
End Enum

Public Enum PPAckCodes
    Success = 0
    Failure = 1
    Warning = 2
    SuccessWithWarning = 3
    FailureWithWarning = 4
End Enum

Public Enum paymentExecStatus
    CREATED
    COMPLETED
    INCOMPLETE
    ''' <summary>
    ''' The brackets let the member be named with a leading underscore, so ToString yields "_ERROR"
    ''' rather than "ERROR".
    ''' </summary>
    [_ERROR]
    REVERSALERROR
    PROCESSING
    PENDING
End Enum

Public Enum transactionStatus
    SUCCESS
    PENDING
    CREATED
    PARTIALLY_REFUNDED
    DENIED
    PROCESSING
    REVERSED
    REFUNDED
    FAILED
End Enum

Public Enum PayPalCurrencies
    AUD
    BRL
    CAD
    CZK
    DKK
    EUR
    HKD
    HUF
    ILS
    JPY
    MRY 'Malaysian Ringgit
    MXN
    NOK
    NZD
    PHP
    PLN
    GBP
    SGD
    SEK
    CHF
    TWD
    THB
    USD
End Enum

#End Region

#Region "CLASSES"
Public Class PPpreApprovalParameters
    Public Property EndDate As Date
    ''' <summary>
    ''' Holds the text "Failure", so an unfilled result is treated as failed.
    ''' </summary>
    Public Property Status As String = PPAckCodes.Failure.ToString
    Public Property preApprovalKey As String = ""
    Public Property StatusNotes As String = ""
End Class

Public Class PP_PayResponse
    Public Property TimeStamp As Date
    Public Property PayKey As String
    Public Property Status As String
    Public Property StatusNotes As String
End Class
#End Region
