-- The practice database: every table and column the program reads or writes, and the rows it
-- expects to find. T-SQL in batches separated by GO; scripts/services.sh loads it into a new, empty
-- database. Columns that the service's start-up (BrineVio modStartup) adds to older databases are
-- already here, with the types it gives them.

CREATE TABLE [AppointmentTypes] (
    [AppointmentTypeID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Adjust] bit NULL DEFAULT (0),
    [AllowMAPickup] bit NULL DEFAULT (0),
    [AppointmentName] nvarchar(255) NULL,
    [ArrivalText] nvarchar(max) NULL,
    [ArrivalVoiceText] nvarchar(max) NULL,
    [AutoLogin] bit NULL DEFAULT (0),
    [CallSilently] bit NULL DEFAULT (0),
    [CheckoutCanBook] bit NULL DEFAULT (0),
    [CheckpointID] uniqueidentifier NULL,
    [ExpertID] uniqueidentifier NULL,
    [FlagDoctor] bit NULL DEFAULT (0),
    [GiveReminder] bit NULL DEFAULT (0),
    [HideFromClient] bit NULL DEFAULT (0),
    [Inactive] bit NULL DEFAULT (0),
    [InvoiceOnArrival] bit NULL DEFAULT (0),
    [InvokeExpert] bit NULL DEFAULT (0),
    [IsAdjustment] bit NULL DEFAULT (0),
    [IsExamination] bit NULL DEFAULT (0),
    [KeepAfterReMAPDefault] bit NULL DEFAULT (0),
    [KeepWithPreferredDC] bit NULL DEFAULT (0),
    [ModifiedUtc] datetime NULL,
    [NonProgramAppointment] bit NULL DEFAULT (0),
    [OldSystemId] nvarchar(255) NULL,
    [ProductID] uniqueidentifier NULL,
    [ReservedTimes] bit NULL DEFAULT (0),
    [StopOnArrival] bit NULL DEFAULT (0),
    [StopOnDeparture] bit NULL DEFAULT (0),
    [SystemEntry] bit NULL DEFAULT (0),
    [TableID] uniqueidentifier NULL,
    [TCATime] float NULL,
    [TextColour] int NULL
)
GO

CREATE TABLE [AppointmentTypesDcTime] (
    [AppointmentTypeID] uniqueidentifier NOT NULL,
    [UserID] uniqueidentifier NOT NULL,
    [Time] float NULL,
    PRIMARY KEY ([AppointmentTypeID], [UserID])
)
GO

CREATE TABLE [AppointmentTypesShiftComponents] (
    [AppointmentTypeID] uniqueidentifier NOT NULL,
    [ShiftComponentID] uniqueidentifier NOT NULL,
    PRIMARY KEY ([AppointmentTypeID], [ShiftComponentID])
)
GO

CREATE TABLE [Arrivals] (
    [ArrivalID] uniqueidentifier NOT NULL PRIMARY KEY,
    [AppointmentTypeID] uniqueidentifier NULL,
    [ArrivalTime] datetime NULL,
    [CallCount] int NULL,
    [Called] bit NULL DEFAULT (0),
    [CalledTime] datetime NULL,
    [Calling] bit NULL DEFAULT (0),
    [CallOrder] datetime NULL,
    [DOB] datetime NULL,
    [FamilyLoginTableID] uniqueidentifier NULL,
    [LoadedTime] datetime NULL,
    [ParentID] uniqueidentifier NULL,
    [PatientID] uniqueidentifier NULL,
    [PatientsAppointmentID] uniqueidentifier NULL,
    [PriorityQueue] bit NULL DEFAULT (0),
    [ReasonForDepartureStop] nvarchar(max) NULL,
    [ReasonForStop] nvarchar(max) NULL,
    [StopOnDeparture] bit NULL DEFAULT (0),
    [Stopped] bit NULL DEFAULT (0),
    [TableID] uniqueidentifier NULL,
    [Unloaded] bit NULL DEFAULT (0),
    [UnLoadedTime] datetime NULL
)
GO

CREATE TABLE [AutoBills] (
    [AutoBillID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BankAccountID] uniqueidentifier NULL,
    [EndDate] datetime NULL,
    [Fee] money NULL,
    [Frequency] nvarchar(255) NULL,
    [NeedsToPayID] uniqueidentifier NULL,
    [NextDate] datetime NULL,
    [PatientID] uniqueidentifier NULL,
    [PCPID] uniqueidentifier NULL,
    [ProductID] uniqueidentifier NULL
)
GO

CREATE TABLE [BankAccounts] (
    [BankAccountID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [AccountName] nvarchar(255) NULL,
    [AccountType] nvarchar(50) NULL,
    [ZTEmail] nvarchar(255) NULL,
    [ZTInactive] bit NULL DEFAULT (0),
    [ZTMerchantID] nvarchar(255) NULL,
    [ZTUserName] nvarchar(255) NULL,
    [ZTPassword] nvarchar(255) NULL,
    [ZTCertificatePath] nvarchar(255) NULL,
    [ZTLogPath] nvarchar(255) NULL,
    [PPReceiverEmail] nvarchar(255) NULL,
    [PPFeesOwed] nvarchar(255) NULL,
    [PPCurrency] nvarchar(10) NULL,
    [ExchangeRate] float NULL,
    [PPEmailSubject] nvarchar(255) NULL,
    [PPEmailBody] nvarchar(max) NULL,
    [PPmaxTotalAmountOfAllPayments] money NULL,
    [PPmaxNumberOfPaymentsPerPeriod] int NULL,
    [PPpreApprovalDuration] int NULL,
    [StripeApikey] nvarchar(255) NULL,
    [StripePK] nvarchar(255) NULL,
    [StripeCurrency] nvarchar(10) NULL,
    [eWayTokenCustomerID] nvarchar(255) NULL,
    [eWayTokenUsername] nvarchar(255) NULL,
    [eWayTokenPassword] nvarchar(255) NULL,
    [ReconcileSettingID] uniqueidentifier NULL
)
GO

CREATE TABLE [CallingQueue] (
    [CallingQueueID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ArrivalID] uniqueidentifier NULL,
    [Event] nvarchar(255) NULL,
    [Note] nvarchar(max) NULL,
    [PatientID] uniqueidentifier NULL,
    [Processed] bit NULL DEFAULT (0),
    [ProcessedTime] datetime NULL,
    [TableID] uniqueidentifier NULL,
    [Timestamp] datetime NULL,
    [UserID] uniqueidentifier NULL
)
GO

CREATE TABLE [CareProgramDetails] (
    [CareProgramDetailID] uniqueidentifier NOT NULL PRIMARY KEY,
    [AdjustmentNumber] int NULL,
    [AppointmentTypeID] uniqueidentifier NULL,
    [CareProgramID] uniqueidentifier NULL,
    [Date] datetime NULL,
    [DocumentTemplateID] uniqueidentifier NULL,
    [Email] bit NULL DEFAULT (0),
    [EmailSmsTemplateID] uniqueidentifier NULL,
    [Frequency] nvarchar(255) NULL,
    [MicroTicID] uniqueidentifier NULL,
    [WeekNumber] int NULL
)
GO

CREATE TABLE [CarePrograms] (
    [CareProgramID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [CrmPatients] (
    [CrmPatientID] uniqueidentifier NOT NULL PRIMARY KEY,
    [CrmId] uniqueidentifier NULL,
    [DateAdded] datetime NULL,
    [ContactId] nvarchar(255) NULL,
    [PatientId] uniqueidentifier NULL,
    [Changed] bit NULL DEFAULT (0),
    [DateChanged] datetime NULL,
    [Email] varchar(200) NULL
)
GO

CREATE TABLE [Crms] (
    [CrmID] uniqueidentifier NOT NULL PRIMARY KEY,
    [CrmType] nvarchar(50) NULL,
    [Credentials] nvarchar(max) NULL,
    [DefaultListId] nvarchar(255) NULL,
    [LastSyncDate] datetime NULL,
    [MaxDaysLookBack] int NULL
)
GO

CREATE TABLE [Days] (
    [DayID] uniqueidentifier NOT NULL PRIMARY KEY,
    [DayName] nvarchar(255) NULL,
    [DayOrder] tinyint NULL,
    [Day] nvarchar(20) NULL
)
GO

CREATE TABLE [Dictionaries] (
    [DictionaryID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [DictionaryItems] (
    [DictionaryItemID] uniqueidentifier NOT NULL PRIMARY KEY,
    [DictionaryID] uniqueidentifier NOT NULL,
    [ShortString] nvarchar(50) NULL,
    [LongString] nvarchar(max) NULL
)
GO

CREATE TABLE [DocumentTemplates] (
    [DocumentTemplateID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Admin] bit NULL DEFAULT (0),
    [DocumentTemplateTypeID] uniqueidentifier NULL,
    [Educational] bit NULL DEFAULT (0),
    [Exercise] bit NULL DEFAULT (0),
    [Extension] nvarchar(255) NULL,
    [Images] bit NULL DEFAULT (0),
    [ModifiedUtc] datetime NULL,
    [Name] nvarchar(255) NULL,
    [NeedsReview] bit NULL DEFAULT (0),
    [ReferralLetter] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [EmailSMSItems] (
    [EmailSmsItemID] uniqueidentifier NOT NULL PRIMARY KEY,
    [From] varchar(500) NOT NULL,
    [To] varchar(500) NOT NULL,
    [Body] varchar(500) NULL,
    [Subject] varchar(500) NULL,
    [Attachments] varchar(500) NULL,
    [GeneratedBy] varchar(100) NULL,
    [DateCreated] datetime NOT NULL,
    [MessageType] varchar(50) NOT NULL,
    [MessageCategory] varchar(50) NOT NULL,
    [Status] varchar(50) NOT NULL,
    [StatusDate] datetime NOT NULL,
    [MessageId] varchar(200) NULL,
    [UserID] uniqueidentifier NULL,
    [PatientID] uniqueidentifier NULL,
    [PatientDocumentID] uniqueidentifier NULL,
    [BatchID] uniqueidentifier NOT NULL DEFAULT ('00000000-0000-0000-0000-000000000000')
)
GO

CREATE TABLE [EmailSmsItemStates] (
    [EmailSmsItemStateID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Details] varchar(500) NULL,
    [EmailSmsItemID] uniqueidentifier NOT NULL,
    [Status] varchar(50) NOT NULL,
    [StatusDate] datetime NOT NULL,
    [UserID] uniqueidentifier NULL
)
GO

CREATE TABLE [EmailSMSTemplates] (
    [EmailSMSTemplateID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Body] nvarchar(max) NULL,
    [Name] nvarchar(255) NULL,
    [Subject] nvarchar(255) NULL,
    [System] bit NULL DEFAULT (0),
    [MessageType] nvarchar(255) NULL,
    [DisableAutoSignature] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [EmailTemplateAttachments] (
    [EmailTemplateAttachmentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [DocumentTemplateID] uniqueidentifier NULL,
    [EmailSmsTemplateID] uniqueidentifier NULL
)
GO

CREATE TABLE [ExamsOrthoTests] (
    [ExamsOrthoTestID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Note] nvarchar(max) NULL,
    [Ordinal] int NULL,
    [OrthoTest] nvarchar(255) NULL,
    [PatientID] uniqueidentifier NULL,
    [PatientsExamID] uniqueidentifier NULL,
    [Severity] float NULL
)
GO

CREATE TABLE [ExpertDetails] (
    [ExpertDetailID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ChildExpertID] uniqueidentifier NULL,
    [ExpertHyperlinkID] uniqueidentifier NULL,
    [ExpertHyperlinkType] nvarchar(255) NULL,
    [ExpertID] uniqueidentifier NULL,
    [ExternalFileName] nvarchar(255) NULL,
    [ExternalHyperlinkArgument] nvarchar(max) NULL,
    [InternalHyperlink] bit NULL DEFAULT (0),
    [Name] nvarchar(255) NULL,
    [Ordinal] tinyint NULL,
    [Text] nvarchar(max) NULL,
    [ToolTip] nvarchar(max) NULL
)
GO

CREATE TABLE [ExpertHyperlinks] (
    [ExpertHyperlinkID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Link] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [Experts] (
    [ExpertID] uniqueidentifier NOT NULL PRIMARY KEY,
    [DateCreated] datetime NULL,
    [DateModified] datetime NULL,
    [ExpertName] nvarchar(255) NULL,
    [GroupID] uniqueidentifier NULL,
    [Inactive] bit NULL DEFAULT (0),
    [LinkedToPatient] bit NULL DEFAULT (0),
    [ModifiedbyUserID] uniqueidentifier NULL
)
GO

CREATE TABLE [Groups] (
    [GroupID] uniqueidentifier NOT NULL PRIMARY KEY,
    [GroupName] nvarchar(255) NULL,
    [CanAdmin] bit NULL DEFAULT (0),
    [CanBroadcastDocAndSms] bit NULL DEFAULT (0),
    [CanClinical] bit NULL DEFAULT (0),
    [CanCloudRetrieve] bit NULL DEFAULT (0),
    [CanCloudSend] bit NULL DEFAULT (0),
    [CanExportPatientDetails] bit NULL DEFAULT (0),
    [CanPromotions] bit NULL DEFAULT (0),
    [CanRemoteShutdown] bit NULL DEFAULT (0),
    [CanReportAdministration] bit NULL DEFAULT (0),
    [CanReportEducation] bit NULL DEFAULT (0),
    [CanReportFinancial] bit NULL DEFAULT (0),
    [CanReportMailMerge] bit NULL DEFAULT (0),
    [CanReportOthers] bit NULL DEFAULT (0),
    [CanReportOthersLookbackDays] int NULL DEFAULT (0),
    [CanReportPerformance] bit NULL DEFAULT (0),
    [CanReportZt] bit NULL DEFAULT (0),
    [CanSettingsGeneral] bit NULL DEFAULT (0),
    [CanSettingsSecurity] bit NULL DEFAULT (0),
    [CanTransDeleteHicaps] bit NULL DEFAULT (0),
    [CanTransRefund] bit NULL DEFAULT (0),
    [CanTransTransfer] bit NULL DEFAULT (0),
    [CanTransWriteoff] bit NULL DEFAULT (0),
    [CanUnpackUpdate] bit NULL DEFAULT (0),
    [CanZtMonitor] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [GroupUsers] (
    [GroupUsersID] uniqueidentifier NOT NULL PRIMARY KEY,
    [GroupID] uniqueidentifier NULL,
    [UserID] uniqueidentifier NULL
)
GO

CREATE TABLE [HicapsTrans] (
    [TransID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ApprovalCode] nvarchar(255) NULL,
    [AuthResponseCode] nvarchar(255) NULL,
    [BenefitAmount] money NULL,
    [CashoutAmount] money NULL,
    [Date] datetime NULL,
    [ExpiryDate] datetime NULL,
    [InvoiceNumber] nvarchar(255) NULL,
    [MemberID] nvarchar(255) NULL,
    [MerchantId] nvarchar(255) NULL,
    [PaymentID] uniqueidentifier NULL,
    [PrimaryAccountNumber] nvarchar(255) NULL,
    [ProviderId] nvarchar(255) NULL,
    [ProviderName] nvarchar(255) NULL,
    [ResponseText] nvarchar(255) NULL,
    [ResponseTime] datetime NULL,
    [RrnNumber] nvarchar(255) NULL,
    [SurchargeAmount] money NULL,
    [TerminalId] nvarchar(255) NULL,
    [TransactionAmount] money NULL,
    [TransactionDate] datetime NULL,
    [TransResponseCode] nvarchar(255) NULL,
    [TransType] nvarchar(255) NULL
)
GO

CREATE TABLE [HicapsTransDetail] (
    [DetailID] uniqueidentifier NOT NULL PRIMARY KEY,
    [BenefitAmount] money NULL,
    [BodyPart] nvarchar(255) NULL,
    [Date] datetime NULL,
    [ItemClaimAmount] money NULL,
    [ItemNumber] nvarchar(255) NULL,
    [ItemResponseCode] nvarchar(255) NULL,
    [LedgerID] uniqueidentifier NULL,
    [PatientCardID] nvarchar(255) NULL,
    [PatientID] uniqueidentifier NULL,
    [ProductID] uniqueidentifier NULL,
    [TransID] uniqueidentifier NULL
)
GO

CREATE TABLE [ImageCalculatedValues] (
    [ImageCalculatedValueID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Available] bit NULL DEFAULT (0),
    [ImageID] uniqueidentifier NULL,
    [ImageTypeCalculatedValueID] uniqueidentifier NULL,
    [Name] nvarchar(255) NULL,
    [Value] float NULL
)
GO

CREATE TABLE [ImageContrastBrightness] (
    [ImageID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Brightness] int NULL,
    [Contrast] int NULL
)
GO

CREATE TABLE [ImageContrasting] (
    [ImageContrastID] uniqueidentifier NOT NULL PRIMARY KEY,
    [EndX] int NULL,
    [EndY] int NULL,
    [ImageID] uniqueidentifier NULL,
    [ImageTypeID] uniqueidentifier NULL,
    [StartX] int NULL,
    [StartY] int NULL
)
GO

CREATE TABLE [ImageRegistrationPoints] (
    [ImageRegistrationPointID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ImageID] uniqueidentifier NULL,
    [ImageTypeID] uniqueidentifier NULL,
    [Name] nvarchar(255) NULL,
    [Ordinal] tinyint NULL,
    [Registered] bit NULL DEFAULT (0),
    [x] float NULL,
    [y] float NULL
)
GO

CREATE TABLE [Images] (
    [ImageID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [ImageTypeID] uniqueidentifier NULL,
    [Date] datetime NULL,
    [Ext] nvarchar(20) NULL,
    [Reviewed] bit NULL DEFAULT (0),
    [DICOMOriginal] bit NULL DEFAULT (0),
    [ModifiedUtcImage] datetime NULL,
    [ModifiedUtcDicom] datetime NULL,
    [X0] float NULL,
    [Y0] float NULL,
    [Zoom] float NULL,
    [Rotation] float NULL,
    [Contrast] int NULL,
    [Brightness] int NULL,
    [LiftUsed] nvarchar(255) NULL,
    [LiftSide] nvarchar(255) NULL
)
GO

CREATE TABLE [ImageTypeCalculatedValues] (
    [ImageTypeCalculatedValueID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ImageTypeID] uniqueidentifier NULL,
    [Name] nvarchar(255) NULL,
    [Optimal] float NULL,
    [Ordinal] int NULL,
    [SDMinus] float NULL,
    [SDPlus] float NULL,
    [Units] nvarchar(255) NULL
)
GO

CREATE TABLE [ImageTypes] (
    [ImageTypeID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Inactive] bit NULL DEFAULT (0),
    [Name] nvarchar(255) NULL,
    [System] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [IpAddresses] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InstanceID] uniqueidentifier NULL,
    [InstanceName] nvarchar(255) NULL,
    [IPAddress] nvarchar(255) NULL,
    [LastConnected] datetime NULL,
    [pid] int NULL,
    [Port] int NULL
)
GO

CREATE TABLE [LedgerPaymentJunction] (
    [LedgerID] uniqueidentifier NOT NULL,
    [PaymentID] uniqueidentifier NOT NULL,
    [PaidAmount] money NULL,
    [PaymentNo] nvarchar(255) NULL,
    [ProviderID] int NULL,
    PRIMARY KEY ([LedgerID], [PaymentID])
)
GO

CREATE TABLE [Ledgers] (
    [LedgerID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [ParentID] uniqueidentifier NULL,
    [PatientsCareProgramID] uniqueidentifier NULL,
    [UserID] uniqueidentifier NULL,
    [DoctorID] uniqueidentifier NULL,
    [LedgerDate] datetime NULL,
    [ProductID] uniqueidentifier NULL,
    [Fee] money NULL,
    [Billed] money NULL,
    [GST] money NULL,
    [StateTax] money NULL,
    [Quantity] int NULL,
    [Total] money NULL,
    [Paid] bit NULL DEFAULT (0),
    [PaidAmount] money NULL,
    [ModifiedByUserID] uniqueidentifier NULL,
    [Void] bit NULL DEFAULT (0),
    [ModifiedDate] datetime NULL,
    [PatientsAppointmentID] uniqueidentifier NULL,
    [InsurancePaid] bit NULL DEFAULT (0),
    [InsuranceDate] datetime NULL,
    [ThirdPartyPaid] bit NULL DEFAULT (0),
    [NeedsToPayID] uniqueidentifier NULL,
    [LedgerProductName] varchar(200) NULL
)
GO

CREATE TABLE [Locks] (
    [LockID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Expires] datetime NULL,
    [MachineName] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [SubName] nvarchar(255) NULL,
    [Pid] int NULL
)
GO

CREATE TABLE [Maintenance] (
    [MaintenanceID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ComputerName] nvarchar(255) NULL,
    [Daily] datetime NULL,
    [Monthly] datetime NULL,
    [Weekly] datetime NULL
)
GO

CREATE TABLE [MedicareItems] (
    [MedicareItemID] uniqueidentifier NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [Microtics] (
    [MicroTicID] uniqueidentifier NOT NULL PRIMARY KEY,
    [MicroTic] nvarchar(255) NULL,
    [Random] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [NeedsToPay] (
    [NeedstoPayID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Amount] money NULL,
    [CCCVN] nvarchar(255) NULL,
    [CCExpiryMonth] nvarchar(255) NULL,
    [CCExpiryYear] nvarchar(255) NULL,
    [CCHolderName] nvarchar(255) NULL,
    [CCNumber] nvarchar(255) NULL,
    [CCProvidername] nvarchar(255) NULL,
    [Date] datetime NULL,
    [DetailedStatus] varchar(1500) NULL,
    [LastAttemptOn] datetime NULL,
    [Message] nvarchar(max) NULL,
    [NoOfAttempts] int NULL,
    [OrderNumber] varchar(25) NULL,
    [ParentID] uniqueidentifier NULL,
    [PatientEmail] nvarchar(255) NULL,
    [PatientID] uniqueidentifier NULL,
    [PatientMobilePhone] nvarchar(255) NULL,
    [PCPID] uniqueidentifier NULL,
    [ReceiptNumber] varchar(30) NULL,
    [SettlementDate] datetime NULL,
    [Status] nvarchar(255) NULL,
    [TransactionDate] datetime NULL,
    [UserID] uniqueidentifier NULL,
    [ZTPaymentAccount] uniqueidentifier NULL,
    [ZtRetryCount] int NULL DEFAULT (0),
    [ZtNextRetryAt] datetime NULL DEFAULT ('1900-01-01')
)
GO

CREATE TABLE [Parents] (
    [ParentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [FamilyName] nvarchar(255) NULL,
    [Address1] nvarchar(255) NULL,
    [Address2] nvarchar(255) NULL,
    [Suburb] nvarchar(255) NULL,
    [State] nvarchar(50) NULL,
    [Postcode] nvarchar(20) NULL,
    [Country] nvarchar(100) NULL,
    [HomePhone] nvarchar(50) NULL,
    [HomeFax] nvarchar(50) NULL,
    [HomeEmail] nvarchar(255) NULL,
    [StatementEmail] nvarchar(255) NULL,
    [StatementsByEmail] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [PatientDocuments] (
    [PatientDocumentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Date] datetime NULL,
    [Deliver] bit NULL DEFAULT (0),
    [Delivered] bit NULL DEFAULT (0),
    [DocID] bigint IDENTITY(1,1) NOT NULL UNIQUE,
    [IncludeInReport] bit NULL DEFAULT (0),
    [ModifiedUtc] datetime NULL,
    [Name] nvarchar(255) NULL,
    [OldSystemId] nvarchar(255) NULL,
    [PatientID] uniqueidentifier NULL,
    [Reviewed] bit NULL DEFAULT (0),
    [Type] nvarchar(255) NULL
)
GO

CREATE TABLE [PatientPayerSettings] (
    [PatientPayerSettingID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [BankAccountID] uniqueidentifier NULL,
    [Type] nvarchar(255) NULL,
    [Json] nvarchar(max) NULL
)
GO

CREATE TABLE [PatientPractitioners] (
    [PatientPractitionerID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Note] nvarchar(max) NULL,
    [PatientID] uniqueidentifier NULL,
    [PractitionerID] uniqueidentifier NULL
)
GO

CREATE TABLE [Patients] (
    [PatientID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Adjustment] nvarchar(max) NULL,
    [Adjustment2] nvarchar(max) NULL,
    [AdjustOnParent] bit NULL DEFAULT (0),
    [AllowNoFurtherAppointments] bit NULL DEFAULT (0),
    [BabyDue] bit NULL DEFAULT (0),
    [BabyDueDate] datetime NULL,
    [Barcode] nvarchar(255) NULL,
    [BypassHicaps] bit NULL DEFAULT (0),
    [CancellationDate] datetime NULL,
    [CancellationReason] nvarchar(255) NULL,
    [Cancelled] bit NULL DEFAULT (0),
    [CardPatientID] nvarchar(255) NULL,
    [CaseNotes] nvarchar(max) NULL,
    [CrmChanged] bit NULL DEFAULT (0),
    [CrmChangedDate] datetime NULL,
    [DateCreated] datetime NULL,
    [DaysToRecall] bigint NULL,
    [Deceased] bit NULL DEFAULT (0),
    [DOB] datetime NULL,
    [Email] nvarchar(255) NULL,
    [Employer] nvarchar(255) NULL,
    [EndDate] datetime NULL,
    [EndOfProgramProcessComplete] bit NULL DEFAULT (0),
    [EwaySettings] nvarchar(max) NULL,
    [eWayToken] nvarchar(255) NULL,
    [Fax] nvarchar(255) NULL,
    [Fingerprint] varbinary(max) NULL,
    [FirstName] nvarchar(255) NULL,
    [HarvestedEmail] nvarchar(255) NULL,
    [Hobbies] nvarchar(max) NULL,
    [Inactive] bit NULL DEFAULT (0),
    [IncludeInMarketing] bit NULL DEFAULT (0),
    [KeepWithPreferredDC] bit NULL DEFAULT (0),
    [KnownAs] nvarchar(255) NULL,
    [Language] nvarchar(255) NULL,
    [LastName] nvarchar(255) NULL,
    [LastRecall] datetime NULL,
    [MedicareExpiry] datetime NULL,
    [MedicareNumber] nvarchar(255) NULL,
    [MedicareOrdinal] nvarchar(255) NULL,
    [Medipass] nvarchar(255) NULL,
    [MembershipFee] money NULL,
    [MembershipFrequency] nvarchar(255) NULL,
    [MembershipNextPayDate] datetime NULL,
    [MinToMA] bigint NULL,
    [MobilePhone] nvarchar(255) NULL,
    [ModifiedUtcFingerprint] datetime NULL,
    [ModifiedUtcName] datetime NULL,
    [NeedReview] bit NULL DEFAULT (0),
    [NeedReviewDate] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [Occupation] nvarchar(255) NULL,
    [OffProgCreditLowWarning] bit NULL DEFAULT (0),
    [OffProgramCreditCardCVN] nvarchar(255) NULL,
    [OffProgramCreditCardExpiryMonth] nvarchar(255) NULL,
    [OffProgramCreditCardExpiryYear] int NULL,
    [OffProgramCreditCardName] nvarchar(255) NULL,
    [OffProgramCreditCardNumber] nvarchar(255) NULL,
    [OffProgramCreditCardType] uniqueidentifier NULL,
    [OffProgramOneTimePay] bit NULL DEFAULT (0),
    [OffProgramPaymentClassID] uniqueidentifier NULL,
    [OffProgramPaymentType] nvarchar(255) NULL,
    [OffProgramPrecentDiscount] float NULL,
    [OffProgramRetail] bit NULL DEFAULT (0),
    [OffProgramSchedulePay] bit NULL DEFAULT (0),
    [OffProgramSchedulePayDeposit] money NULL,
    [OffProgramSchedulePayFrequency] nvarchar(255) NULL,
    [OffProgramSchedulePayInstallments] money NULL,
    [OffProgramSchedulePayNoOfInstallments] tinyint NULL,
    [OffProgramSchedulePayStartDate] datetime NULL,
    [OffProgramScholarship] bit NULL DEFAULT (0),
    [OffProgWarnNumberAdjustment] int NULL,
    [OHWStatus] int NULL,
    [OHWStatusDate] datetime NULL,
    [OHWStatusLog] nvarchar(max) NULL,
    [OldSystemID] nvarchar(255) NULL,
    [OverrideLastnamefirstFirstnamelast] bit NULL DEFAULT (0),
    [ParentID] uniqueidentifier NULL,
    [PatientHook] nvarchar(max) NULL,
    [PercentDiscount] float NULL,
    [PIN] nvarchar(255) NULL,
    [PreferredDoctorID] uniqueidentifier NULL,
    [PreferredTableID] uniqueidentifier NULL,
    [ProgramID] uniqueidentifier NULL,
    [ProviderAccount] nvarchar(255) NULL,
    [ProviderBalance] money NULL,
    [ProviderCaseNotes] nvarchar(max) NULL,
    [ProviderDiscount] money NULL,
    [ProviderEndDate] datetime NULL,
    [ProviderID] int NULL,
    [ProviderMaxBalance] money NULL,
    [ProviderMaxVisits] int NULL,
    [ProviderStartDate] datetime NULL,
    [ProviderVisits] int NULL,
    [ReadablePatientID] nvarchar(255) NULL,
    [RecommendedProgramID] uniqueidentifier NULL,
    [ReferredByPatientID] uniqueidentifier NULL,
    [ReferredByPromotionID] uniqueidentifier NULL,
    [ReminderCall] bit NULL DEFAULT (0),
    [ReminderCallForAppointment] bit NULL DEFAULT (0),
    [ReminderCallForAppointmentDate] datetime NULL,
    [ReminderCallForAppointmentNote] nvarchar(255) NULL,
    [StartDate] datetime NULL,
    [StopOnArrivalIfMoneyOwed] bit NULL DEFAULT (0),
    [StripeSettings] nvarchar(max) NULL,
    [SuppressEducationalDocuments] bit NULL DEFAULT (0),
    [Title] nvarchar(255) NULL,
    [UpdatedBy] nvarchar(255) NULL,
    [Warning] nvarchar(max) NULL,
    [WorkPhone] nvarchar(255) NULL,
    [ZTPaymentAccount] uniqueidentifier NULL,
    [RendavioAddress] nvarchar(255) NULL,
    [RendavioChanged] bit NULL DEFAULT (0),
    [RendavioClientId] nvarchar(255) NULL,
    [RendavioHash] bigint NULL
)
GO

CREATE TABLE [PatientsAdjustments] (
    [PatientsAdjustmentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [Date] datetime NULL
)
GO

CREATE TABLE [PatientsAppointments] (
    [PatientsAppointmentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [AppointmentTypeID] uniqueidentifier NULL,
    [CareProgramDetailID] uniqueidentifier NULL,
    [Confirmed] bit NULL DEFAULT (0),
    [CreatedByUserID] uniqueidentifier NULL,
    [CreatedDate] datetime NULL,
    [Date] datetime NULL,
    [DayID] uniqueidentifier NULL,
    [DoctorID] uniqueidentifier NULL,
    [DocumentTemplateID] uniqueidentifier NULL,
    [FollowUpInitiated] bit NULL DEFAULT (0),
    [KeepWithReMAP] bit NULL DEFAULT (0),
    [MicroTicID] uniqueidentifier NULL,
    [ModifiedByUserID] uniqueidentifier NULL,
    [ModifiedDate] datetime NULL,
    [NonProgramAppointment] bit NULL DEFAULT (0),
    [Note] nvarchar(max) NULL,
    [OSA] bit NULL DEFAULT (0),
    [ParentID] uniqueidentifier NULL,
    [PatientID] uniqueidentifier NULL,
    [PatientsCareProgramID] uniqueidentifier NULL,
    [Status] nvarchar(255) NULL,
    [RendavioChanged] bit NULL DEFAULT (0),
    [RendavioClientId] nvarchar(255) NULL,
    [RendavioHash] bigint NULL
)
GO

CREATE TABLE [PatientsCarePrograms] (
    [PatientsCareProgramID] uniqueidentifier NOT NULL PRIMARY KEY,
    [AgreedFeeLimit] bit NULL DEFAULT (0),
    [Cancelled] bit NULL DEFAULT (0),
    [CareProgramID] uniqueidentifier NULL,
    [CreditCardCVN] nvarchar(255) NULL,
    [CreditCardExpiryMonth] nvarchar(255) NULL,
    [CreditCardExpiryYear] int NULL,
    [CreditCardName] nvarchar(255) NULL,
    [CreditCardNumber] nvarchar(255) NULL,
    [CreditCardType] uniqueidentifier NULL,
    [CreditLowWarning] bit NULL DEFAULT (0),
    [DayID1] uniqueidentifier NULL,
    [DayID2] uniqueidentifier NULL,
    [DayID3] uniqueidentifier NULL,
    [DayID4] uniqueidentifier NULL,
    [DayID5] uniqueidentifier NULL,
    [EndDate] datetime NULL,
    [FivePerWeek1] bit NULL DEFAULT (0),
    [FivePerWeek2] bit NULL DEFAULT (0),
    [FivePerWeek3] bit NULL DEFAULT (0),
    [FivePerWeek4] bit NULL DEFAULT (0),
    [FivePerWeek5] bit NULL DEFAULT (0),
    [FourPerWeek1] bit NULL DEFAULT (0),
    [FourPerWeek2] bit NULL DEFAULT (0),
    [FourPerWeek3] bit NULL DEFAULT (0),
    [FourPerWeek4] bit NULL DEFAULT (0),
    [FourPerWeek5] bit NULL DEFAULT (0),
    [IntelligentCompression] bit NULL DEFAULT (0),
    [Mapped] bit NULL DEFAULT (0),
    [MembershipFee] money NULL,
    [MembershipFrequency] nvarchar(255) NULL,
    [MembershipNextPayDate] datetime NULL,
    [OnePerEightWeeks1] bit NULL DEFAULT (0),
    [OnePerEightWeeks2] bit NULL DEFAULT (0),
    [OnePerEightWeeks3] bit NULL DEFAULT (0),
    [OnePerEightWeeks4] bit NULL DEFAULT (0),
    [OnePerEightWeeks5] bit NULL DEFAULT (0),
    [OnePerFourWeeks1] bit NULL DEFAULT (0),
    [OnePerFourWeeks2] bit NULL DEFAULT (0),
    [OnePerFourWeeks3] bit NULL DEFAULT (0),
    [OnePerFourWeeks4] bit NULL DEFAULT (0),
    [OnePerFourWeeks5] bit NULL DEFAULT (0),
    [OnePerSixWeeks1] bit NULL DEFAULT (0),
    [OnePerSixWeeks2] bit NULL DEFAULT (0),
    [OnePerSixWeeks3] bit NULL DEFAULT (0),
    [OnePerSixWeeks4] bit NULL DEFAULT (0),
    [OnePerSixWeeks5] bit NULL DEFAULT (0),
    [OnePerThreeWeeks1] bit NULL DEFAULT (0),
    [OnePerThreeWeeks2] bit NULL DEFAULT (0),
    [OnePerThreeWeeks3] bit NULL DEFAULT (0),
    [OnePerThreeWeeks4] bit NULL DEFAULT (0),
    [OnePerThreeWeeks5] bit NULL DEFAULT (0),
    [OnePerTwelveWeeks1] bit NULL DEFAULT (0),
    [OnePerTwelveWeeks2] bit NULL DEFAULT (0),
    [OnePerTwelveWeeks3] bit NULL DEFAULT (0),
    [OnePerTwelveWeeks4] bit NULL DEFAULT (0),
    [OnePerTwelveWeeks5] bit NULL DEFAULT (0),
    [OnePerTwoWeeks1] bit NULL DEFAULT (0),
    [OnePerTwoWeeks2] bit NULL DEFAULT (0),
    [OnePerTwoWeeks3] bit NULL DEFAULT (0),
    [OnePerTwoWeeks4] bit NULL DEFAULT (0),
    [OnePerTwoWeeks5] bit NULL DEFAULT (0),
    [OnePerWeek1] bit NULL DEFAULT (0),
    [OnePerWeek2] bit NULL DEFAULT (0),
    [OnePerWeek3] bit NULL DEFAULT (0),
    [OnePerWeek4] bit NULL DEFAULT (0),
    [OnePerWeek5] bit NULL DEFAULT (0),
    [OneTimePay] bit NULL DEFAULT (0),
    [PatientID] uniqueidentifier NULL,
    [PaymentClassID] uniqueidentifier NULL,
    [PaymentType] nvarchar(255) NULL,
    [PercentDiscount] float NULL,
    [Prioritise] bit NULL DEFAULT (0),
    [ProgramTotalFee] money NULL,
    [ProviderAccount] nvarchar(255) NULL,
    [ProviderBalance] money NULL,
    [ProviderCaseNotes] nvarchar(max) NULL,
    [ProviderDiscount] money NULL,
    [ProviderEndDate] datetime NULL,
    [ProviderID] int NULL,
    [ProviderMaxBalance] money NULL,
    [ProviderMaxVisits] int NULL,
    [ProviderStartDate] datetime NULL,
    [ProviderVisits] int NULL,
    [Retail] bit NULL DEFAULT (0),
    [SameDayOk] bit NULL DEFAULT (0),
    [SameDayMinApart] int NULL,
    [ScheduledPay] bit NULL DEFAULT (0),
    [SchedulePayDeposit] money NULL,
    [SchedulePayFrequency] nvarchar(255) NULL,
    [SchedulePayinstallments] money NULL,
    [SchedulePayNoOfInstallments] tinyint NULL,
    [SchedulePayStartDate] datetime NULL,
    [Scholarship] bit NULL DEFAULT (0),
    [StartDate] datetime NULL,
    [StopOnArrivalIfMoneyOwed] bit NULL DEFAULT (0),
    [ThreePerWeek1] bit NULL DEFAULT (0),
    [ThreePerWeek2] bit NULL DEFAULT (0),
    [ThreePerWeek3] bit NULL DEFAULT (0),
    [ThreePerWeek4] bit NULL DEFAULT (0),
    [ThreePerWeek5] bit NULL DEFAULT (0),
    [Time1] nvarchar(255) NULL,
    [Time2] nvarchar(255) NULL,
    [Time3] nvarchar(255) NULL,
    [Time4] nvarchar(255) NULL,
    [Time5] nvarchar(255) NULL,
    [TwoPerWeek1] bit NULL DEFAULT (0),
    [TwoPerWeek2] bit NULL DEFAULT (0),
    [TwoPerWeek3] bit NULL DEFAULT (0),
    [TwoPerWeek4] bit NULL DEFAULT (0),
    [TwoPerWeek5] bit NULL DEFAULT (0),
    [WarnNumberAdjustment] int NULL,
    [ZTPaymentAccount] uniqueidentifier NULL
)
GO

CREATE TABLE [PatientsDisplayImageTypes] (
    [PatientsDisplayImageTypeID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [ImageTypeID] uniqueidentifier NULL
)
GO

CREATE TABLE [PatientsExams] (
    [PatientsExamID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [UserID] uniqueidentifier NULL,
    [Date] datetime NULL,
    [LiftUsed] nvarchar(255) NULL,
    [LiftSide] nvarchar(255) NULL,
    [NotesExam] nvarchar(max) NULL,
    [NotesDoctor] nvarchar(max) NULL,
    [NotesPatient] nvarchar(max) NULL,
    [Diagnosis] nvarchar(max) NULL,
    [CoMorbities] nvarchar(max) NULL,
    [GoalsOfCare] nvarchar(max) NULL,
    [ManagementPlan] nvarchar(max) NULL,
    [Prognosis] nvarchar(max) NULL,
    [xrRequestDate] datetime NULL,
    [xrRequestingDr] nvarchar(255) NULL,
    [xrIndication1] nvarchar(255) NULL,
    [xrIndication2] nvarchar(255) NULL,
    [xrIndication3] nvarchar(255) NULL,
    [xrStudy1] nvarchar(255) NULL,
    [xrStudy2] nvarchar(255) NULL,
    [xrStudy3] nvarchar(255) NULL,
    [xrNumImages] int NULL
)
GO

CREATE TABLE [PatientsMessages] (
    [PatientsMessageID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [Message] nvarchar(max) NULL,
    [DeliverAt] nvarchar(50) NULL
)
GO

CREATE TABLE [PatientsWorkshops] (
    [PatientsWorkshopID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [ParentID] uniqueidentifier NULL
)
GO

CREATE TABLE [PaymentClass] (
    [PaymentClassID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NULL
)
GO

CREATE TABLE [PaymentMethods] (
    [PaymentMethodID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Discontinued] bit NULL DEFAULT (0),
    [IsCheque] bit NULL DEFAULT (0),
    [IsEFTPOS] bit NULL DEFAULT (0),
    [Method] nvarchar(255) NULL,
    [Settings] nvarchar(max) NULL,
    [ReconcileSettingID] uniqueidentifier NULL
)
GO

CREATE TABLE [Payments] (
    [PaymentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Amount] money NULL,
    [BankAccountID] uniqueidentifier NULL,
    [ChequeBankAndBranch] nvarchar(255) NULL,
    [ChequeDrawer] nvarchar(255) NULL,
    [CreditCardCVN] nvarchar(255) NULL,
    [CreditCardExpiry] datetime NULL,
    [CreditCardName] nvarchar(255) NULL,
    [CreditCardNumber] nvarchar(255) NULL,
    [Date] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [ParentID] uniqueidentifier NULL,
    [PaymentMethodID] uniqueidentifier NULL,
    [ReceiptNumber] varchar(50) NULL,
    [TppPaymentId] uniqueidentifier NULL,
    [ZTMachineName] varchar(100) NULL
)
GO

CREATE TABLE [PPpreApprovals] (
    [PreApprovalKey] varchar(50) NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [BankAccountID] uniqueidentifier NULL,
    [Status] varchar(50) NULL,
    [StatusDate] datetime NULL,
    [StatusNotes] nvarchar(max) NULL,
    [DateCreated] datetime NULL,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [Currency] nvarchar(10) NULL,
    [maxTotalAmountOfAllPayments] money NULL,
    [maxNumberOfPaymentsPerPeriod] int NULL,
    [CurrentPayments] int NULL,
    [CurrentPaymentsAmount] money NULL
)
GO

CREATE TABLE [Practices] (
    [PracticeID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PracticeName] nvarchar(255) NULL,
    [Address1] nvarchar(255) NULL,
    [Address2] nvarchar(255) NULL,
    [Suburb] nvarchar(255) NULL,
    [Postcode] nvarchar(20) NULL,
    [State] nvarchar(50) NULL,
    [Country] nvarchar(100) NULL,
    [Telephone] nvarchar(50) NULL,
    [Fax] nvarchar(50) NULL,
    [EMail] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [Practitioners] (
    [PractitionerID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PracticeID] uniqueidentifier NULL,
    [Title] nvarchar(50) NULL,
    [GivenName] nvarchar(255) NULL,
    [FamilyName] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [Email] nvarchar(255) NULL
)
GO

CREATE TABLE [Products] (
    [ProductID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Barcode] nvarchar(255) NULL,
    [CatalogueName] nvarchar(255) NULL,
    [CatalogueNumber] nvarchar(255) NULL,
    [CheckFrequencyID] int NULL,
    [CheckpointID] uniqueidentifier NULL,
    [ContractItem] bit NULL DEFAULT (0),
    [DefaultAccountID] uniqueidentifier NULL,
    [Discontinued] bit NULL DEFAULT (0),
    [GST] bit NULL DEFAULT (0),
    [Inactive] bit NULL DEFAULT (0),
    [InsuranceCode] nvarchar(255) NULL,
    [InsuranceItem] bit NULL DEFAULT (0),
    [IsPrimaryAdjustment] bit NULL DEFAULT (0),
    [LocationID] int NULL,
    [NameOnInsurance] nvarchar(255) NULL,
    [OldSystemId] nvarchar(255) NULL,
    [OrderMultiple] int NULL,
    [OrderMultipleName] nvarchar(255) NULL,
    [ProductName] nvarchar(255) NULL,
    [ProductType] nvarchar(255) NULL,
    [AlwaysBillOffProgram] bit NOT NULL DEFAULT (0),
    [PurchasePrice] money NULL,
    [ReorderLevel] int NULL,
    [ReorderQty] int NULL,
    [SaleItem] bit NULL DEFAULT (0),
    [SalePrice] money NULL,
    [StateTaxApplies] bit NULL DEFAULT (0),
    [SubTypeID] uniqueidentifier NULL,
    [SupplierID] int NULL,
    [Units] nvarchar(255) NULL,
    [Url] nvarchar(255) NULL
)
GO

CREATE TABLE [Profiling] (
    [ProfilingID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Event] nvarchar(255) NULL,
    [Machine] nvarchar(255) NULL,
    [UserID] uniqueidentifier NULL,
    [PatientID] uniqueidentifier NULL,
    [StartTime] datetime NULL,
    [EndTime] datetime NULL,
    [Duration] int NULL
)
GO

CREATE TABLE [ProfilingSteps] (
    [ProfilingStepID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ProfilingID] uniqueidentifier NULL,
    [Ordinal] int NULL,
    [Step] nvarchar(255) NULL,
    [Duration] int NULL
)
GO

CREATE TABLE [PromotionDetails] (
    [RunID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PromotionalCode] nvarchar(255) NULL
)
GO

CREATE TABLE [Receipt] (
    [ReceiptNo] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PaymentID] uniqueidentifier NULL,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [ReconcileSettings] (
    [ReconcileSettingID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Interval] nvarchar(255) NULL,
    [TimeZone] nvarchar(255) NULL,
    [TimeOfDay] datetime NULL,
    [DelayDays] int NULL,
    [LastGeneratedDate] datetime NULL,
    [TempAccountName] nvarchar(255) NULL,
    [TempAccountNameXeroId] uniqueidentifier NULL,
    [DestAccountName] nvarchar(255) NULL,
    [DestAccountNameXeroId] uniqueidentifier NULL,
    [ZtEnabled] bit NULL DEFAULT (0),
    [ZtEmail] nvarchar(255) NULL,
    [UseXero] bit NULL DEFAULT (0),
    [XeroClientId] nvarchar(255) NULL,
    [XeroClientSecret] nvarchar(255) NULL,
    [SalesCode] nvarchar(255) NULL,
    [BankFeesCode] nvarchar(255) NULL,
    [PracticeContactName] nvarchar(255) NULL,
    [StripeContactName] nvarchar(255) NULL
)
GO

CREATE TABLE [RenvodexPayments] (
    [RenvodexPaymentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [CustomerReference] nvarchar(255) NULL,
    [PaymentReceived] money NULL,
    [TransactionID] int NULL,
    [FirstName] nvarchar(255) NULL,
    [LastName] nvarchar(255) NULL,
    [DateSettled] datetime NULL,
    [PaymentType] nvarchar(50) NULL,
    [PatientID] uniqueidentifier NULL
)
GO

CREATE TABLE [ScheduledPayVelbeDex] (
    [ScheduledPayVelbeDexID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ParentID] uniqueidentifier NULL,
    [PatientID] uniqueidentifier NULL,
    [PCPID] uniqueidentifier NULL,
    [NeedsToPayID] uniqueidentifier NULL,
    [PaymentAmount] money NULL,
    [CreatedDate] datetime NULL,
    [ScheduledPayStartDate] datetime NULL,
    [PaymentDate] datetime NULL,
    [CreatedBy] varchar(200) NULL,
    [Error] varchar(200) NULL,
    [RepeatAfter] nvarchar(50) NULL
)
GO

CREATE TABLE [SmtpServers] (
    [SmtpServerID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Description] nvarchar(255) NULL,
    [ServerName] nvarchar(255) NULL,
    [Port] int NULL,
    [Username] nvarchar(255) NULL,
    [Password] nvarchar(255) NULL,
    [EnableSSL] bit NULL DEFAULT (0),
    [IsSystem] bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [Sounds] (
    [SoundsID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Active] bit NULL DEFAULT (0),
    [Location] nvarchar(255) NULL,
    [ModifiedUtc] datetime NULL,
    [Module] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [StockTakeItems] (
    [ProductID] uniqueidentifier NOT NULL,
    [StocktakeID] int NOT NULL,
    [Count] int NULL,
    PRIMARY KEY ([StocktakeID], [ProductID])
)
GO

CREATE TABLE [SystemSettings] (
    [PracticeID] uniqueidentifier NULL,
    [PracticeName] nvarchar(255) NULL,
    [PracticeAddress] nvarchar(max) NULL,
    [PracticeEmail] nvarchar(255) NULL,
    [PracticeWeb] nvarchar(255) NULL,
    [PracticeTelephone] nvarchar(50) NULL,
    [PracticeFax] nvarchar(50) NULL,
    [SMTPServer] nvarchar(255) NULL,
    [SMTPPort] int NULL,
    [SMTPAuthenticate] bit NULL DEFAULT (0),
    [SMTPUsername] nvarchar(255) NULL,
    [SMTPPassword] nvarchar(255) NULL,
    [SMTPEnableSSL] bit NULL DEFAULT (0),
    [SMSProvider] nvarchar(100) NULL,
    [SMSCountryCode] nvarchar(10) NULL,
    [PhoneCountryCode] nvarchar(10) NULL,
    [SMSSignature] nvarchar(255) NULL DEFAULT (''),
    [SmsServerType] nvarchar(50) NULL,
    [SmsSmtpServer] varchar(50) NOT NULL DEFAULT ('Marketing'),
    [SmtpServerTransID] uniqueidentifier NOT NULL DEFAULT ('00000000-0000-0000-0000-000000000000'),
    [CCEmailandSMS] bit NULL DEFAULT (0),
    [iPadEmail] nvarchar(255) NULL,
    [RendavioApiKey] nvarchar(255) NULL,
    [CurrencyDecimalPlaces] int NULL,
    [GST] decimal(9,4) NULL,
    [StateTaxRate] decimal(9,4) NULL,
    [Version] int NULL,
    [UnpackedVersion] nvarchar(50) NULL,
    [SLModule] nvarchar(255) NULL,
    [EncryptedStatus] nvarchar(255) NULL,
    [EncryptedDateOfStatus] nvarchar(255) NULL,
    [EncryptedCheckDate] nvarchar(255) NULL,
    [DataStoragePath] nvarchar(255) NULL,
    [AwsId] nvarchar(255) NULL,
    [AwsSecret] nvarchar(255) NULL,
    [AwsRegion] nvarchar(50) NULL,
    [AwsBucket] nvarchar(255) NULL,
    [ModifiedUtcLogo] datetime NULL,
    [CallingInterval] int NULL,
    [AppBookInterval] int NULL,
    [RenvodexClientId] int NULL,
    [RenvodexAccountId] int NULL,
    [RenvodexPassword] nvarchar(255) NULL,
    [RenvodexLastCheckDate] datetime NULL,
    [ZtUseRetries] bit NOT NULL DEFAULT (0),
    [ZTMaximumAttempts] int NULL,
    [ZTRetryInverval] int NULL,
    [ZTTransFrequency] int NULL,
    [ZTCreditCardExpiryNotification] int NULL,
    [LastPaymentNo] bigint NULL
)
GO

CREATE TABLE [TableCallingMessages] (
    [TableCallingMessageID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Active] bit NULL DEFAULT (0),
    [Message] nvarchar(max) NULL,
    [ModifiedUtc] datetime NULL,
    [TableID] uniqueidentifier NULL
)
GO

CREATE TABLE [TableCallingTones] (
    [TableCallingToneID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Extension] nvarchar(255) NULL,
    [Filename] nvarchar(255) NULL,
    [ModifiedUtc] datetime NULL,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [Tables] (
    [TableID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Active] bit NULL DEFAULT (0),
    [ArrivalID] uniqueidentifier NULL,
    [Available] bit NULL DEFAULT (0),
    [LastPatientID] uniqueidentifier NULL,
    [Location] nvarchar(255) NULL,
    [LoggedOnDoctorID] uniqueidentifier NULL,
    [Name] nvarchar(255) NULL,
    [PatientID] uniqueidentifier NULL,
    [PID] int NULL,
    [TickerTime] datetime NULL,
    [TableCallingToneID] uniqueidentifier NULL
)
GO

CREATE TABLE [Tags] (
    [TagID] uniqueidentifier NOT NULL PRIMARY KEY,
    [TagName] nvarchar(255) NULL
)
GO

CREATE TABLE [TppPayments] (
    [TppPaymentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ProviderId] int NULL,
    [PaymentDate] datetime NULL,
    [Amount] money NULL,
    [PaymentMethodId] uniqueidentifier NULL,
    [ReceiptNumber] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [CreatedDate] datetime NULL
)
GO

CREATE TABLE [Users] (
    [UserID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Username] nvarchar(255) NULL,
    [Title] nvarchar(50) NULL,
    [GivenName] nvarchar(255) NULL,
    [FamilyName] nvarchar(255) NULL,
    [ProviderNumber] nvarchar(50) NULL
)
GO

CREATE TABLE [VelbeDexFailedPayments] (
    [VelbeDexFailedPaymentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PatientID] uniqueidentifier NULL,
    [ParentID] uniqueidentifier NULL
)
GO

CREATE TABLE [VelbeDexTrials] (
    [VelbeDexTrialID] uniqueidentifier NOT NULL PRIMARY KEY,
    [NeedsToPayID] uniqueidentifier NULL,
    [Date] datetime NULL,
    [Message] varchar(1000) NULL,
    [MessageType] varchar(50) NULL,
    [AffectedTables] varchar(50) NULL,
    [AffectedRows] varchar(25) NULL
)
GO

-- Rows the program expects to find in a new database.

INSERT INTO [SystemSettings] ([PracticeID], [CurrencyDecimalPlaces], [GST], [StateTaxRate], [Version], [ZTMaximumAttempts])
VALUES (NEWID(), 2, 0.1, 0, 357, 3);
GO

INSERT INTO [Maintenance] ([ComputerName], [Daily], [Weekly], [Monthly]) VALUES ('', GETDATE(), GETDATE(), GETDATE());
GO

INSERT INTO [Products] ([ProductID], [ProductName], [ProductType], [SupplierID], [LocationID], [CheckFrequencyID], [OrderMultiple], [SalePrice]) VALUES (NEWID(), 'Payment', 'Payment', 1, 1, 1, 1, 0);
INSERT INTO [Products] ([ProductID], [ProductName], [ProductType], [SupplierID], [LocationID], [CheckFrequencyID], [OrderMultiple], [SalePrice]) VALUES (NEWID(), 'Write off', 'Payment', 1, 1, 1, 1, 0);
INSERT INTO [Products] ([ProductID], [ProductName], [ProductType], [SupplierID], [LocationID], [CheckFrequencyID], [OrderMultiple], [SalePrice]) VALUES (NEWID(), 'Refund', 'Payment', 1, 1, 1, 1, 0);
INSERT INTO [Products] ([ProductID], [ProductName], [ProductType], [SupplierID], [LocationID], [CheckFrequencyID], [OrderMultiple], [SalePrice]) VALUES (NEWID(), 'Transfer', 'Payment', 1, 1, 1, 1, 0);
INSERT INTO [Products] ([ProductID], [ProductName], [ProductType], [SupplierID], [LocationID], [CheckFrequencyID], [OrderMultiple], [SalePrice]) VALUES (NEWID(), 'Unassigned', 'Payment', 1, 1, 1, 1, 0);
INSERT INTO [Products] ([ProductID], [ProductName], [ProductType], [SupplierID], [LocationID], [CheckFrequencyID], [OrderMultiple], [SalePrice]) VALUES (NEWID(), 'Adjustment', 'Service', 1, 1, 1, 1, 0);
GO

INSERT INTO [PaymentMethods] ([PaymentMethodID], [Method]) VALUES (NEWID(), 'Pre-Paid Credit');
INSERT INTO [PaymentMethods] ([PaymentMethodID], [Method]) VALUES (NEWID(), 'Transfer');
INSERT INTO [PaymentMethods] ([PaymentMethodID], [Method]) VALUES (NEWID(), 'Write Off');
GO

INSERT INTO [PaymentClass] ([PaymentClassID], [Name]) VALUES (NEWID(), 'Membership');
GO

INSERT INTO [ImageTypes] ([ImageTypeID], [Name], [System]) VALUES (NEWID(), 'Patient Photo', 1);
GO

INSERT INTO [Days] ([DayID], [Day], [DayName], [DayOrder]) VALUES (NEWID(), 'Sunday', 'Sunday', 0);
INSERT INTO [Days] ([DayID], [Day], [DayName], [DayOrder]) VALUES (NEWID(), 'Monday', 'Monday', 1);
INSERT INTO [Days] ([DayID], [Day], [DayName], [DayOrder]) VALUES (NEWID(), 'Tuesday', 'Tuesday', 2);
INSERT INTO [Days] ([DayID], [Day], [DayName], [DayOrder]) VALUES (NEWID(), 'Wednesday', 'Wednesday', 3);
INSERT INTO [Days] ([DayID], [Day], [DayName], [DayOrder]) VALUES (NEWID(), 'Thursday', 'Thursday', 4);
INSERT INTO [Days] ([DayID], [Day], [DayName], [DayOrder]) VALUES (NEWID(), 'Friday', 'Friday', 5);
INSERT INTO [Days] ([DayID], [Day], [DayName], [DayOrder]) VALUES (NEWID(), 'Saturday', 'Saturday', 6);
GO
