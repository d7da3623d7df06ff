Namespace Models
''' <summary>
''' Reading the product edition (SKU) that SystemSettings.SLModule holds encrypted.
''' </summary>
Public Module SlClient
    ''' <summary>
    ''' Read as License does: a blank value is Express; a decrypted name that is no member gives
    ''' the enum's zero value.
    ''' </summary>
    Public Function SkuFromEncrypted(encryptedSku As String) As IxmenexSku
        If String.IsNullOrWhiteSpace(encryptedSku) Then Return IxmenexSku.Express
        Dim sku As IxmenexSku
        [Enum].TryParse(Encryption.Encryption.TripleDesDecode(encryptedSku), sku)
        Return sku
    End Function
End Module
End Namespace
