''' <summary>
''' Categorises messages by kind: service, checking, payment, database update or error.
''' </summary>
Public Enum ZtMessageTypes
    [Service]
    Checking
    Payment
    DbUpdate
    ZtError
End Enum
