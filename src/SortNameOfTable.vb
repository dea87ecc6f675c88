''' <summary>
''' Sorts TableInfo items by Name with String.CompareTo. Any other item type throws
''' InvalidCastException.
''' </summary>
Public Class SortNameOfTable
    Implements IComparer

    Dim isAsc As Boolean = True

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        If (isAsc) Then
            Return DirectCast(x, TableInfo).Name.CompareTo(DirectCast(y, TableInfo).Name)
        Else
            Return DirectCast(y, TableInfo).Name.CompareTo(DirectCast(x, TableInfo).Name)
        End If
    End Function

    Public Sub ChangeAsc()
        ' Starts ascending. Each call flips the direction for later comparisons.
        isAsc = Not (isAsc)
    End Sub
End Class
