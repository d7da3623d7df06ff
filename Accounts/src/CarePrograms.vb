' Computes a care program's retail fee from tables of program details, appointment types and
' products. Each detail is matched to its appointment type, which adds its product's sale price
' when invoiced on arrival and the primary adjustment product's price when Adjust is set.
Imports DAL
Imports DAL.Models
Public Class CarePrograms
    Dim _cpds As HashSet(Of CareProgramDetail)
    Dim _ats As HashSet(Of AppointmentType)
    Dim _products As HashSet(Of Product)

    Sub New(dtCareProgramDetails As DataTable, dtAppointmentTypes As DataTable, dtProducts As DataTable)
        Me._ats = DatabaseUtils.TableToList(Of AppointmentType)(dtAppointmentTypes).ToHashSet
        Me._products = DatabaseUtils.TableToList(Of Product)(dtProducts).ToHashSet
        Me._cpds = DatabaseUtils.TableToList(Of CareProgramDetail)(dtCareProgramDetails).ToHashSet
    End Sub

    Public Function CalculateRetailFee() As Decimal
        ' The primary adjustment product is required even when no appointment type has Adjust set.
        Dim feeAdjustProduct = _products.FirstOrDefault(Function(p) p.IsPrimaryAdjustment)
        If feeAdjustProduct Is Nothing Then
            Throw New Exception("Primary adjustment is not defined in products")
        End If
        Dim paAmount = feeAdjustProduct.SalePrice
        Dim cpftSum = _cpds.Sum(Function(cpd)
                                    Dim tempAmount As Decimal = 0
                                    ' A detail whose appointment type is not found adds nothing,
                                    ' and a missing invoice product adds 0.
                                    Dim at = Me._ats.FirstOrDefault(Function(at1) at1.AppointmentTypeID = cpd.AppointmentTypeID)
                                    If at IsNot Nothing Then
                                        If at.InvoiceOnArrival Then
                                            Dim product = _products.FirstOrDefault(Function(p) p.ProductID = at.ProductID)
                                            tempAmount += If(product Is Nothing, 0, product.SalePrice)
                                        End If
                                        ' Example: a type invoiced on arrival with a 40 product
                                        ' and Adjust, plus a type with Adjust only, at adjustment
                                        ' price 15, total 70.
                                        tempAmount += If(at.Adjust, paAmount, 0)
                                    End If
                                    Return tempAmount
                                End Function)
        Return cpftSum
    End Function
End Class
