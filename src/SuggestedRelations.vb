Imports System.IO
Imports IxviVik

Friend NotInheritable Class RelationInfo
    Public Property SourceSchema As String = String.Empty
    Public Property SourceTable As String = String.Empty
    Public Property TargetSchema As String = String.Empty
    Public Property TargetTable As String = String.Empty
    Public Property SourceColumn As String = String.Empty
    Public Property TargetColumn As String = String.Empty
    Public Property JoinType As QueryJoinType
End Class

''' <summary>
''' Joins the user wants the auto join to suggest, kept as a text file beside the program's other
''' settings. One relation a line:
''' sourceSchema;sourceTable;sourceColumn;targetSchema;targetTable;targetColumn[;joinType], where
''' the join type is a QueryJoinType name or number (inner when left out). Lines with fewer than
''' six fields are skipped.
''' </summary>
Friend Module SuggestedRelations

    Private ReadOnly DefinitionsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), StringTable.ReadString(12912), StringTable.ReadString(12931), "relations.txt")

    ''' <summary>
    ''' The file's text, or an empty string when there is no file.
    ''' </summary>
    Public Function ReadDefinitions() As String
        Return If(File.Exists(DefinitionsFile), File.ReadAllText(DefinitionsFile), String.Empty)
    End Function

    Public Function Parse(definitions As String) As IEnumerable(Of RelationInfo)
        Dim relations As New List(Of RelationInfo)()
        For Each line In If(definitions, String.Empty).Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = line.Split(";"c).Select(Function(part) part.Trim()).ToArray()
            If parts.Length < 6 Then Continue For
            Dim joinType As QueryJoinType = QueryJoinType.InnerJoin
            If parts.Length > 6 Then [Enum].TryParse(parts(6), True, joinType)
            relations.Add(New RelationInfo With {.SourceSchema = parts(0), .SourceTable = parts(1), .SourceColumn = parts(2), .TargetSchema = parts(3), .TargetTable = parts(4), .TargetColumn = parts(5), .JoinType = joinType})
        Next
        Return relations
    End Function

End Module
