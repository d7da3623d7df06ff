''' <summary>
''' Lists email kinds: a card expiry warning, and decline or invalid-card notices.
''' </summary>
Public Enum ZtEmailType
    CcExpiryWarning
    CcDeclined
    CcInvalidCard
    PpDeclined
    EWayDeclined
End Enum
