Imports QueryDesigner
Imports System.IO
Imports System.Text
Imports System.Web.Script.Serialization

Namespace Global.IxviVik

    ''' <summary>
    ''' Deserialize builds this with its default constructor and sets only the keys present in the
    ''' file. Missing keys keep these defaults, and absent lists stay empty rather than Nothing.
    ''' </summary>
    Public NotInheritable Class DesignerSession
        Public Property Version As Integer = 53
        Public Property Dialect As Integer
        Public Property ConnectionDisplayName As String = String.Empty
        Public Property ConnectionString As String = String.Empty
        Public Property CommandType As Integer
        Public Property TargetTableId As String = String.Empty
        Public Property Distinct As Boolean
        Public Property TopCount As Integer?
        Public Property AutoFormatSql As Boolean = True
        Public Property SqlText As String = String.Empty
        Public Property Tables As List(Of DesignerSessionTable) = New List(Of DesignerSessionTable)
        Public Property Joins As List(Of DesignerSessionJoin) = New List(Of DesignerSessionJoin)
        Public Property Columns As List(Of DesignerSessionColumn) = New List(Of DesignerSessionColumn)
    End Class

    Public NotInheritable Class DesignerSessionTable
        Public Property Id As String = String.Empty
        Public Property SchemaName As String = String.Empty
        Public Property TableName As String = String.Empty
        Public Property AliasName As String = String.Empty
        Public Property AliasIsAutomatic As Boolean
        Public Property TableHint As String = String.Empty
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    Public NotInheritable Class DesignerSessionJoin
        Public Property LeftTableId As String = String.Empty
        Public Property LeftColumn As String = String.Empty
        Public Property RightTableId As String = String.Empty
        Public Property RightColumn As String = String.Empty
        Public Property JoinType As Integer
        Public Property AdditionalCondition As String = String.Empty
    End Class

    Public NotInheritable Class DesignerSessionColumn
        Public Property TableId As String = String.Empty
        Public Property SourceColumn As String = String.Empty
        Public Property Expression As String = String.Empty
        Public Property AliasName As String = String.Empty
        Public Property AliasIsAutomatic As Boolean
        Public Property Visible As Boolean
        Public Property Aggregate As String = String.Empty
        Public Property GroupBy As Boolean
        Public Property Filter As String = String.Empty
        Public Property OrFilter As String = String.Empty
        Public Property Having As String = String.Empty
        Public Property OrHaving As String = String.Empty
        Public Property Sort As Integer
        Public Property SortOrder As Integer
        Public Property UpdateValue As String = String.Empty
    End Class

    Public NotInheritable Class SessionStore
        Private Sub New()
        End Sub

        Public Shared Function EncodeBase64(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(value))
        End Function

        Public Shared Function DecodeBase64(ByVal value As String) As String
            ' Null and empty both become empty, so a round trip through EncodeBase64 never yields
            ' Nothing. Text that is not valid Base64 throws FormatException.
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Return Encoding.UTF8.GetString(Convert.FromBase64String(value))
        End Function

        Public Shared Sub Save(ByVal fileName As String, ByVal session As DesignerSession)
            If String.IsNullOrWhiteSpace(fileName) Then
                Throw New ArgumentException("Nome del file non valido.", NameOf(fileName))
            End If

            If session Is Nothing Then
                Throw New ArgumentNullException(NameOf(session))
            End If

            Dim directoryName As String = Path.GetDirectoryName(fileName)

            ' GetDirectoryName returns an empty string for a bare file name and Nothing for a root
            ' path. Both cases skip creating a folder.
            If Not String.IsNullOrWhiteSpace(directoryName) Then
                Directory.CreateDirectory(directoryName)
            End If

            ' JavaScriptSerializer rejects output longer than its default MaxJsonLength of
            ' 2,097,152 characters. Raising the limit lets large sessions with long SQL text save
            ' without an exception.
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer() With {
                .MaxJsonLength = Integer.MaxValue
            }

            File.WriteAllText(fileName, serializer.Serialize(session), Encoding.UTF8)
        End Sub

        Public Shared Function Load(ByVal fileName As String) As DesignerSession
            ' A blank name or a missing file returns Nothing instead of throwing, so callers must
            ' check the result. Malformed JSON still throws from Deserialize.
            If String.IsNullOrWhiteSpace(fileName) OrElse Not File.Exists(fileName) Then
                Return Nothing
            End If

            ' This must match the limit used by Save, or a file written there could be too long to
            ' read back.
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer() With {
                .MaxJsonLength = Integer.MaxValue
            }

            Return serializer.Deserialize(Of DesignerSession)(File.ReadAllText(fileName, Encoding.UTF8))
        End Function
    End Class

End Namespace
