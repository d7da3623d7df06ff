Namespace Models
''' <summary>
''' The table a model class maps to, read by the shared GetOne/GetOneById/GetList of ObjectCrud.
''' </summary>
<AttributeUsage(AttributeTargets.Class, Inherited:=False)>
Public NotInheritable Class TableNameAttribute
    Inherits Attribute

    Public ReadOnly Property Name As String

    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class
End Namespace
