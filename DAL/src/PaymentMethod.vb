' Maps payment-method rows to an enum in both directions. GetMethod turns a stored Method text
' into a Methods value. GetOneByMethod and GetOneByMethodName go the other way and create the row
' if it is missing. GetOneByPrefixName adds a second lookup from SystemSettings payment prefixes,
' routed through GetOneByMethod. GetCached reads through a shared cache that all instances use.
Imports DAL.Models

<TableName("PaymentMethods")>
Public Class PaymentMethod

    Inherits ObjectCrud(Of PaymentMethod)

    Const TableName As String = "PaymentMethods"

    Private Shared ReadOnly _cache As New Cache(Of PaymentMethod)

    Public Sub New(dr As Object)
        MyBase.New(dr, PaymentMethod.TableName)
    End Sub

    Public Sub New()
        MyBase.New(PaymentMethod.TableName)
        ' A new row gets its own key up front, so it can be saved or cached before any database
        ' call.
        Me.PaymentMethodID = Guid.NewGuid
    End Sub

    Public Property Discontinued As Boolean

    Public Property IsCheque As Boolean

    Public Property IsEFTPOS As Boolean

    Public Property Method As String

    Public Property PaymentMethodID As Guid

    Public Property Settings As String

    Public Property ReconcileSettingID As Guid

    Public Enum Methods
        EFTPOS = 0
        HICAPS = 1
        VelbeDex = 2
        Checkout = 3
        PrePaidCredit = 4
        WriteOff = 5
        Other = 6
        Unknown = 7
        CreditCard = 8
        Stripe = 9
        Transfer = 10
    End Enum

    Public Function GetMethod() As Methods

        ' These stored names contain spaces or dashes, or differ from their enum names, so they
        ' need explicit cases.
        Select Case Me.Method
            Case "VelbeDex"
                Return Methods.VelbeDex
            Case "Pre-Paid Credit"
                Return Methods.PrePaidCredit
            Case "Write Off"
                Return Methods.WriteOff
            Case "Credit Card"
                Return Methods.CreditCard
            Case "Other"
                Return Methods.Other
            Case Else
                Dim r As Methods
                ' Enum.TryParse covers names that match the enum exactly, such as "EFTPOS".
                ' Numeric text also parses, and any other text falls back to Other.
                If System.Enum.TryParse(Of Methods)(Me.Method, r) Then
                    Return r
                Else
                    Return Methods.Other
                End If
        End Select

    End Function

    Public Function GetReconcileSettings() As DAL.Models.ReconcileSetting
        Return ReconcileSetting.GetOneById(Me.ReconcileSettingID)
    End Function

    Public Shared Function GetCached(id As Guid, Optional maxAgeSec As Integer = 10) As PaymentMethod
        ' The cache call has its third argument set to True, and the maxAgeSec value is passed
        ' through to it.
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function

    Public Shared Function GetOneByMethod(methodEnum As PaymentMethod.Methods) As PaymentMethod
        ' This uses the same display names as GetMethod, so the two stay symmetric. Unknown has no
        ' case and returns Nothing.
        Select Case methodEnum
            Case Methods.EFTPOS
                Return GetOneByMethodName("EFTPOS")
            Case Methods.HICAPS
                Return GetOneByMethodName("HICAPS")
            Case Methods.Checkout
                Return GetOneByMethodName("Checkout")
            Case Methods.VelbeDex
                Return GetOneByMethodName("VelbeDex")
            Case Methods.PrePaidCredit
                Return GetOneByMethodName("Pre-Paid Credit")
            Case Methods.WriteOff
                Return GetOneByMethodName("Write Off")
            Case Methods.Other
                Return GetOneByMethodName("Other")
            Case Methods.CreditCard
                Return GetOneByMethodName("Credit Card")
            Case Methods.Stripe
                Return GetOneByMethodName("Stripe")
            Case Methods.Transfer
                Return GetOneByMethodName("Transfer")
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Function GetOneByMethodName(methodName As String) As PaymentMethod
        ' Doubling single quotes keeps a name such as O'Brien inside the string literal, and a
        ' null name is matched as empty.
        Dim r As PaymentMethod = PaymentMethod.GetOne($"Method = '{If(methodName, String.Empty).Replace("'", "''")}'", Nothing)
        If r Is Nothing Then
            ' A missing method is created and saved on first lookup, so each call after that finds
            ' the same row.
            r = New PaymentMethod
            r.Method = methodName
            r.Save(True)
        End If
        Return r
    End Function

    Public Shared Function GetOneByPrefixName(prefix As SystemSettings.PaymentPrefixes) As PaymentMethod
        ' Any prefix without its own case, including new enum members, resolves to the Other
        ' method.
        Select Case prefix
            Case SystemSettings.PaymentPrefixes.EFT
                Return GetOneByMethod(Methods.EFTPOS)
            Case SystemSettings.PaymentPrefixes.HIC
                Return GetOneByMethod(Methods.HICAPS)
            Case SystemSettings.PaymentPrefixes.PRE
                Return GetOneByMethod(Methods.PrePaidCredit)
            Case SystemSettings.PaymentPrefixes.ZER
                Return GetOneByMethod(Methods.VelbeDex)
            Case SystemSettings.PaymentPrefixes.CHO
                Return GetOneByMethod(Methods.Checkout)
            Case SystemSettings.PaymentPrefixes.WRI
                Return GetOneByMethod(Methods.WriteOff)
            Case SystemSettings.PaymentPrefixes.STR
                Return GetOneByMethod(Methods.Stripe)
            Case SystemSettings.PaymentPrefixes.TRA
                Return GetOneByMethod(Methods.Transfer)
            Case Else
                Return GetOneByMethod(Methods.Other)
        End Select
    End Function

End Class
