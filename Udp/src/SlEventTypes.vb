''' <summary>
''' Kinds of events carried between clients. Every member has an explicit value, so reordering keeps
''' the numbers stable. UdpSave picks a member by appending "s" to a saved object's class name, so
''' those member names must match exactly.
''' </summary>
Public Enum SlEventTypes
    Appointments = 0
    Patients = 1
    Ledgers = 2
    ExpertSettings = 3
    ExpertCompleteOrStarted = 4
    TrainingProgress = 5
    HomepageBanner = 6
    CallingQueueUpdate = 7
    CallingQueueProcessed = 8
    DepartureStopCreated = 9
    LingoMessage = 10
    LingoUserOnline = 11
    LingoUserOffline = 12
    LingoClose = 13
    UpdateStatusChange = 14
    Shutdown = 15
    SecuritySettings = 16
    ZtNewTransaction = 17
    TableState = 18
    EmailSmsItem = 19
    Arrivals = 20
    AppointmentTypes = 21
    UpdateTransport = 22
    Test = 23
    PatientMessages = 24
    AddRecord = 25
    CheckForItemsToProcess = 26
    SlSaveCardSuccess = 27
    SlUpdateLedger = 28
    velbeDexPayment = 29
End Enum
