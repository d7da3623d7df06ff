Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The images of Resources.resx, in the shape the resource generator gives them.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("PayPal.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Private Function Image(name As String) As Global.System.Drawing.Bitmap
            Return CType(ResourceManager.GetObject(name, Culture), Global.System.Drawing.Bitmap)
        End Function

        Friend ReadOnly Property IE() As Global.System.Drawing.Bitmap
            Get
                Return Image("IE")
            End Get
        End Property

        Friend ReadOnly Property ipad() As Global.System.Drawing.Bitmap
            Get
                Return Image("ipad")
            End Get
        End Property

        Friend ReadOnly Property SendMail() As Global.System.Drawing.Bitmap
            Get
                Return Image("SendMail")
            End Get
        End Property

        Friend ReadOnly Property Shutdown() As Global.System.Drawing.Bitmap
            Get
                Return Image("Shutdown")
            End Get
        End Property
    End Module
End Namespace
