' Maps a Products table row onto a Product object through the ObjectCRUD base, which each
' constructor gives the table name. The product type is stored as text, and the GetProductType and
' SetProductType pair turns it into and out of the ProductTypes enum. Reads by id can go through
' one cache that every instance shares. DataTable edits are saved in bulk, and the built-in rows
' are found by matching fixed name and type text.
Namespace Models
<TableName("Products")>
Public Class Product
	Inherits ObjectCRUD(Of Product)

    ''' <summary>
    ''' Both constructors and SaveDataTableChanges use this, so it has to match the TableName
    ''' attribute above.
    ''' </summary>
    Private Const TableName As String = "Products"

	Public Enum ProductTypes
		Product
		Payment
		Service
	End Enum

	Public Enum SystemProducts
		Payment
		WriteOff
		Refund
		Transfer
		Adjustment
		InitialConsult
		Unassigned
	End Enum

	Public Sub New(idDrXml As Object)
		MyBase.New(idDrXml, TableName)
	End Sub

	''' <summary>
	''' A new row gets a fresh Guid key, and its four integer settings start at 1 rather than 0.
	''' </summary>
	Public Sub New()
		MyBase.New(TableName)
		Me.ProductID = System.Guid.NewGuid()
		Me.SupplierID = 1
		Me.LocationID = 1
		Me.CheckFrequencyID = 1
		Me.OrderMultiple = 1
	End Sub

	''' <summary>
	''' TryParse is case-sensitive here and leaves result at its default of Product (0) when it
	''' fails. "Service" gives Service, while "service", "Widget" or Nothing all give Product.
	''' </summary>
	Public Function GetProductType() As ProductTypes
		Dim result As ProductTypes
		System.Enum.TryParse(Me.ProductType, result)
		Return result
	End Function

	''' <summary>
	''' Stores the enum member name, so the value reads back correctly through GetProductType.
	''' </summary>
	Public Sub SetProductType(productType As ProductTypes)
		Me.ProductType = productType.ToString()
	End Sub

	''' <summary>
	''' Gives the reorder amount in single units, for example an OrderMultiple of 12 and a
	''' ReorderQty of 3 give 36.
	''' </summary>
	Public Function ReorderInUnits() As Integer
		Return Me.OrderMultiple * Me.ReorderQty
	End Function

	Public Property Barcode As String
	Public Property CatalogueName As String
	Public Property CatalogueNumber As String
	Public Property CheckFrequencyID As Integer
	Public Property CheckpointID As System.Guid
	Public Property ContractItem As Boolean
	Public Property DefaultAccountID As System.Guid
	Public Property Discontinued As Boolean
	Public Property GST As Boolean
	Public Property Inactive As Boolean
	Public Property InsuranceCode As String
	Public Property InsuranceItem As Boolean
	Public Property IsPrimaryAdjustment As Boolean
	Public Property LocationID As Integer
	Public Property NameOnInsurance As String
	Public Property OldSystemId As String
	Public Property OrderMultiple As Integer
	Public Property OrderMultipleName As String
	Public Property ProductID As System.Guid
	Public Property ProductName As String
	Public Property ProductType As String
	Public Property AlwaysBillOffProgram As Boolean
	Public Property PurchasePrice As Decimal
	Public Property ReorderLevel As Integer
	Public Property ReorderQty As Integer
	Public Property SaleItem As Boolean
	Public Property SalePrice As Decimal
	Public Property StateTaxApplies As Boolean
	Public Property SubTypeID As System.Guid
	Public Property SupplierID As Integer
	Public Property Units As String
	Public Property Url As String

	''' <summary>
	''' Shared, so every caller in the process reads from and fills this one cache.
	''' </summary>
	Private Shared ReadOnly _cache As New Cache(Of Product)()
	Public Shared Function GetCachedProduct(id As System.Guid, Optional maxAgeSec As Integer = 10) As Product
		' maxAgeSec defaults to 10 seconds, and the caller gets the Value of whatever the cache
		' returns.
		Return _cache.GetObject(id, maxAgeSec, True).Value
	End Function
	Public Shared Sub SaveDataTableChanges(dt As System.Data.DataTable)
        ChangeSet.SaveDataTableChanges(Of Product)(dt, TableName)
	End Sub
	''' <summary>
	''' Built-in items are found by exact name and type text, so renaming those rows breaks the
	''' lookup. A value without a case, such as InitialConsult, returns Nothing.
	''' </summary>
	Public Shared Function GetSystemProduct(productType As Product.SystemProducts) As Product
		Select Case productType
			Case SystemProducts.Payment
				Return ObjectCrud(Of Product).GetOne("ProductName = 'Payment' and ProductType = 'Payment'", Nothing)
			Case SystemProducts.WriteOff
				Return ObjectCrud(Of Product).GetOne("ProductName = 'Write off' and ProductType = 'Payment'", Nothing)
			Case SystemProducts.Refund
				Return ObjectCrud(Of Product).GetOne("ProductName = 'Refund' and ProductType = 'Payment'", Nothing)
			Case SystemProducts.Transfer
				Return ObjectCrud(Of Product).GetOne("ProductName = 'Transfer' and ProductType = 'Payment'", Nothing)
			Case SystemProducts.Adjustment
				' Adjustment is the only built-in item matched with type 'Service' and not
				' 'Payment'.
				Return ObjectCrud(Of Product).GetOne("ProductName = 'Adjustment' and ProductType = 'Service'", Nothing)
			Case SystemProducts.Unassigned
				Return ObjectCrud(Of Product).GetOne("ProductName = 'Unassigned' and ProductType = 'Payment'", Nothing)
		End Select

		Return Nothing
	End Function

End Class
End Namespace
