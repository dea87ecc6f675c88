''' <summary>
''' Ties a result grid to the one table its rows came from, so edits can be written back. A
''' result that cannot be edited keeps CanEdit False and says why in ReadOnlyReason.
''' </summary>
Friend NotInheritable Class TableBinding
    Public Property Connection As ConnectionInfo
    Public Property SourceTable As TableInfo
    Public Property KeyColumnNames As List(Of String) = New List(Of String)()
    Public Property CanEdit As Boolean
    Public Property ReadOnlyReason As String = String.Empty
End Class
