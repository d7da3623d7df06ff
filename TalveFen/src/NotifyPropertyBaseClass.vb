' Gives data classes change notification and two reflection helpers. SetField stores a value and
' raises PropertyChanged only when the value differs. SetFields copies same-named properties from
' one object to another. ValidateMe checks every property marked with MaxLengthAttribute. Derived
' classes route their property setters through SetField and call ValidateMe before writing data
' back.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports DAL
Public Class NotifyPropertyBaseClass
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' CallerMemberName fills propertyName from the calling setter, so SetField(_x, value) inside
    ''' FirstName raises PropertyChanged with "FirstName". A value the default comparer finds equal
    ''' leaves the field untouched and raises nothing.
    ''' </summary>
    Protected Function SetField(Of T)(ByRef field As T, ByVal value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        If EqualityComparer(Of T).[Default].Equals(field, value) Then Return False
        field = value
        OnPropertyChanged(propertyName)
        Return True
    End Function

    ''' <summary>
    ''' Properties are matched by name on the runtime types, not on TS and TD. A source property
    ''' with no same-named property on dest is skipped.
    ''' </summary>
    Protected Shared Sub SetFields(Of TS, TD)(source As TS, dest As TD)
        If source Is Nothing OrElse dest Is Nothing Then Throw New Exception("Source and Dest must be defined")
        For Each propertyInfo As Reflection.PropertyInfo In source.GetType().GetProperties()
            Dim destProp = dest.GetType().GetProperty(propertyInfo.Name)
            If destProp Is Nothing Then Continue For
            destProp.SetValue(dest, propertyInfo.GetValue(source))
        Next
    End Sub

    Protected Sub ValidateMe()
        Dim messages As New List(Of String)

        ' Get all properties of the class
        For Each prop In Me.GetType().GetProperties()
            ' Check for MaxLengthAttribute
            Dim maxLengthAttr = CType(Attribute.GetCustomAttribute(prop, GetType(MaxLengthAttribute)), MaxLengthAttribute)
            If maxLengthAttr IsNot Nothing Then
                ' Values that are not strings are measured by the length of their ToString text.
                Dim value = prop.GetValue(Me)

                ' Check if the value is null, skip further validation
                If value Is Nothing Then Continue For

                ' Check the length of the string value against MaxLengthAttribute
                If value.ToString().Length > maxLengthAttr.Length Then
                    messages.Add($"'{prop.Name}' exceeds max length of {maxLengthAttr.Length}.")
                End If
            End If
        Next

        ' Violations are collected before throwing, so one exception lists every over-long
        ' property. For example, a 51-character FirstName under MaxLength(50) adds "'FirstName'
        ' exceeds max length of 50."
        If messages.Count > 0 Then
            Dim errorMessage = $"Validation failed for {Me.GetType().Name}:{vbNewLine}{String.Join(vbNewLine, messages)}"
            Throw New Exception(errorMessage)
        End If
    End Sub

End Class
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
Public Class MaxLengthAttribute
    Inherits Attribute
    Public ReadOnly Property Length As Integer
    Public Sub New(length As Integer)
        Me.Length = length
    End Sub
End Class
