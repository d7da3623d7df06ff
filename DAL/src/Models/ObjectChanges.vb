Namespace Models
Public Module ObjectChanges

    ''' <summary>
    ''' Every readable, writable property that differs is copied from source onto dest. When dest is
    ''' Nothing, each value is compared with itself, so nothing is written.
    ''' </summary>
    Public Sub UpdateObject(Of T)(source As T, dest As T)
        ' cycle all public get-able properties
        For Each pi As System.Reflection.PropertyInfo In source.GetType().GetProperties
            If pi.CanRead Then
                ' get orig and current values
                Dim origValue As Object = pi.GetValue(source)
                Dim currValue As Object = If(dest Is Nothing, origValue, pi.GetValue(dest))
                ' if anyone is nothing, only consider them changed if the other one
                ' is not nothing/empty.
                If pi.CanWrite AndAlso FieldsDiffer(origValue, currValue) Then
                    pi.SetValue(dest, origValue)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Properties come from other's runtime type and are read from orig by reflection, so orig must
    ''' expose the same property names.
    ''' </summary>
    Public Function GetChangedFields(Of T)(orig As Object, other As T) As List(Of String)
        Dim result As New List(Of String)

        ' cycle all public get-able properties
        For Each pi As System.Reflection.PropertyInfo In other.GetType().GetProperties
            If pi.CanRead Then
                ' get orig and current values
                Dim origValue As Object = If(other Is Nothing, Nothing, CallByName(other, pi.Name, CallType.Get))
                Dim currValue As Object = pi.GetValue(orig)

                ' if anyone is nothing, only consider them changed if the other one
                ' is not nothing/empty.

                If FieldsDiffer(origValue, currValue) Then
                    result.Add(pi.Name)
                End If
            End If
        Next

        Return result
    End Function

    Private Function FieldsDiffer(origValue As Object, currValue As Object) As Boolean
        ' Values whose type name contains "List" count as Nothing, so two lists never count as
        ' changed.
        Dim origNothing = origValue Is Nothing OrElse IsList(origValue)
        Dim currNothing = currValue Is Nothing OrElse IsList(currValue)

        If origNothing Then
            Return Not currNothing
        Else
            If currNothing Then Return True
        End If

        ' both are not nothing, let's check them:
        Select Case origValue.GetType.Name
            Case "Byte[]"
                ' Byte arrays are compared element by element, not by reference.
                Return BytesDiffer(origValue, currValue)
            Case "DateTime"
                ' use ticks
                Return Math.Abs(CDate(currValue).Ticks - CDate(origValue).Ticks) > 100000
            Case Else
                Return origValue <> currValue
        End Select
    End Function

    Private Function BytesDiffer(b1 As Byte(), b2 As Byte()) As Boolean
        Return Not b1.SequenceEqual(b2)
    End Function
    Private Function IsList(currentValue As Object) As Boolean
        Return currentValue.GetType.Name.Contains("List")
    End Function

End Module
End Namespace
