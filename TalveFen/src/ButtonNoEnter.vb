' Button subclass that declines Enter during dialog-key processing and passes every other key to
' standard Button handling.
Imports System.Security.Permissions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles


Public Class ButtonNoEnter
    Inherits System.Windows.Forms.Button

    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If keyData = Keys.Enter Then Return False Else Return MyBase.ProcessDialogKey(keyData)
    End Function
End Class
