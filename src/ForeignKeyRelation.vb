''' <summary>
''' One foreign-key link from a parent column to a child column. Every text property starts empty
''' rather than Nothing, so it can be compared without null checks.
''' </summary>
Friend NotInheritable Class ForeignKeyRelation

    Public Sub New()
        Me.Name = String.Empty
        Me.ParentSchema = String.Empty
        Me.ParentTable = String.Empty
        Me.ParentColumn = String.Empty
        Me.ChildSchema = String.Empty
        Me.ChildTable = String.Empty
        Me.ChildColumn = String.Empty
    End Sub

    Public Property Name As String
    Public Property ParentSchema As String
    Public Property ParentTable As String
    Public Property ParentColumn As String
    Public Property ChildSchema As String
    Public Property ChildTable As String
    Public Property ChildColumn As String

End Class
