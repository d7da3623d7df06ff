' The program's Encryption library, which the repository does not hold, written here from its
' callers: TripleDES text encryption and the edition (SKU) check of the licence.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.Encryption
    ''' <summary>
    ''' TripleDES over UTF-8 text, as base64. Nothing or "" stays "".
    ''' </summary>
    Public Class Encryption
        Private Shared ReadOnly Key As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("Encryption.TripleDes.Key")).Take(24).ToArray()
        Private Shared ReadOnly IV As Byte() = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes("Encryption.TripleDes.IV")).Take(8).ToArray()

        Private Shared Function Transform(data As Byte(), encrypt As Boolean) As Byte()
            Using tdes = TripleDES.Create()
                Using t = If(encrypt, tdes.CreateEncryptor(Key, IV), tdes.CreateDecryptor(Key, IV))
                    Return t.TransformFinalBlock(data, 0, data.Length)
                End Using
            End Using
        End Function

        Public Shared Function TripleDesEncode(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            Return Convert.ToBase64String(Transform(Encoding.UTF8.GetBytes(s), True))
        End Function

        ''' <summary>
        ''' Text that is not the output of TripleDesEncode (a masked card number, a PayPal key) gives "".
        ''' </summary>
        Public Shared Function TripleDesDecode(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            Try
                Return Encoding.UTF8.GetString(Transform(Convert.FromBase64String(s), False))
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

    Public Class Security
        ''' <summary>
        ''' The licensed edition of the practice database that connString reaches, read from
        ''' SystemSettings.SLModule as License reads it.
        ''' </summary>
        Public Shared Function GetSKU(connString As String) As DAL.IxmenexSKU
            Using conn As New SqlConnection(connString), cmd As New SqlCommand("SELECT TOP(1) SLModule FROM SystemSettings", conn)
                conn.Open()
                Return DAL.Models.SlClient.SkuFromEncrypted(DAL.Clean.CleanString(cmd.ExecuteScalar()))
            End Using
        End Function
    End Class
End Namespace
