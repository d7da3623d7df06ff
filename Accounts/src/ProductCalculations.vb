' Loads the Products table once per instance and turns a product id plus caller overrides into one
' priced line item. GetProductFromId picks the discount from the product type and the new-item
' flag, rounds the fee and the billed amount to the system currency precision, and then extracts
' GST and state tax from the tax-inclusive total through the shared rate helpers.
Imports DAL
Imports DAL.Models

Public Class ProductCalculations
    ReadOnly _ds As New DataSet
    ''' <summary>
    ''' A snapshot of the product rows taken in the constructor; lookups never query again, so this
    ''' instance does not see later database changes.
    ''' </summary>
    ReadOnly _products As List(Of DAL.Models.Product)
    ''' <summary>
    ''' Supplies the currency precision and the GST and state tax rates for every calculation here.
    ''' </summary>
    ReadOnly _ss As SystemSettings = SystemSettings.GetCachedSystemSettings(10)

    ''' <summary>
    ''' The priced result returned to callers; Discount is a fraction where 1 means 100%.
    ''' </summary>
    Public Class Product
        Public Property ProductId As Guid
        Public Property Fee As Decimal
        Public Property GSTPayable As Decimal
        Public Property StateTaxPayable As Decimal
        Public Property HICAPSEnabled As Boolean
        Public Property GSTRate As Decimal
        Public Property StateTaxRate As Decimal
        Public Property ProductType As String
        Public Property AlwaysBillOffProgram As Boolean
        Public Property BillAsOffProgram As Boolean
        Public Property Quantity As Integer
        Public Property Discount As Decimal
        Public Property Billed As Decimal
        Public Property Total As Decimal
    End Class

    ''' <summary>
    ''' The query runs at construction, so each new instance costs a database round trip.
    ''' </summary>
    Public Sub New()
        Dim fd = New Retries.FillDataSetParallel()
        With fd
            .Add("Products",
                 "Select ProductID, StateTaxApplies, GST, SalePrice, InsuranceCode, InsuranceItem, ProductType, AlwaysBillOffProgram FROM Products",
                 False, False, 0, True)
            .AddAllToDataSet(_ds)
        End With

        _products = DatabaseUtils.TableToList(Of DAL.Models.Product)(_ds.Tables("Products"))
    End Sub

    ''' <summary>
    ''' A fee of -1 means "use the product's SalePrice"; any other value, including 0, replaces it.
    ''' </summary>
    Public Function GetProductFromId(productId As Guid,
                                     Optional newItem As Boolean = False,
                                     Optional discount As Decimal = 0,
                                     Optional quantity As Integer = 1,
                                     Optional fee As Decimal = -1) As Product

        Dim p = _products.FirstOrDefault(Function(p1) p1.ProductID = productId)
        If p Is Nothing Then Return Nothing

        ' Payment lines are fully discounted, Service lines keep the caller's discount, Product
        ' lines drop it when new, and any other type keeps it unchanged.
        Select Case p.ProductType
            Case "Payment"
                discount = Decimal.One ' 100%
            Case "Service"
                discount = discount
            Case "Product"
                discount = If(newItem, Decimal.Zero, discount)
            Case Else
        End Select

        ' Every non-Service type counts as off-program, as does any product flagged
        ' AlwaysBillOffProgram.
        Dim billAsOffProgram = (p.ProductType <> "Service") OrElse p.AlwaysBillOffProgram
        ' For new items this overrides the branches above, so a new Payment line also ends up with
        ' a zero discount.
        If billAsOffProgram AndAlso newItem Then discount = Decimal.Zero

        Dim item As New Product With {
                .ProductId = productId,
                .HICAPSEnabled = p.InsuranceItem AndAlso Not String.IsNullOrEmpty(p.InsuranceCode),
                .ProductType = p.ProductType,
                .AlwaysBillOffProgram = p.AlwaysBillOffProgram,
                .BillAsOffProgram = billAsOffProgram,
                .Quantity = quantity,
                .Discount = discount,
                .Fee = Math.Round(If(fee = Decimal.MinusOne, p.SalePrice, fee), _ss.CurrencyDecimalPlaces)
                }

        ' For example, fee 50, discount 0.2 and quantity 3 give Billed 40 and Total 120; rounding
        ' happens per unit, before the quantity is applied.
        item.Billed = Math.Round((item.Fee * (Decimal.One - item.Discount)), _ss.CurrencyDecimalPlaces)
        item.Total = item.Billed * item.Quantity
        item.GSTPayable = GstFromProduct(p, item.Total)
        item.StateTaxPayable = StateTaxFromProduct(p, item.Total)
        item.StateTaxRate = GetStateTaxRate(p)
        item.GSTRate = GetGstRate(p)

        Return item
    End Function

    Private Function GetStateTaxRate(p As DAL.Models.Product) As Decimal
        Return If(p.StateTaxApplies, _ss.StateTaxRate, 0)
    End Function

    Private Function GetGstRate(p As DAL.Models.Product) As Decimal
        Return If(p.GST, _ss.GST, 0)
    End Function

    Private Function GstFromProduct(p As DAL.Models.Product, fee As Decimal) As Decimal
        Return CalculateTaxFromPrice(GetGstRate(p), fee)
    End Function

    Private Function StateTaxFromProduct(p As DAL.Models.Product, fee As Decimal) As Decimal
        Return CalculateTaxFromPrice(GetStateTaxRate(p), fee)
    End Function

    ''' <summary>
    ''' Treats fee as tax-inclusive: at rate 0.1, a fee of 110 gives 110 × (1 − 1/1.1) = 10; rate 0
    ''' gives 0.
    ''' </summary>
    Private Function CalculateTaxFromPrice(rate As Decimal, fee As Decimal) As Decimal
        Dim ret As Decimal = fee * (Decimal.One - (Decimal.One / (Decimal.One + rate)))
        Return Math.Round(ret, _ss.CurrencyDecimalPlaces)
    End Function

End Class
