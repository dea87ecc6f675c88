Imports System.Globalization
Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits Form

    Private Async Function RunCommandTextAsync(commandText As String) As Task(Of Boolean)

        Dim commandType As QueryCommandType = QueryCommandType.SelectCommand

        ' When no command type is recognised, the text is not run and True is still returned
        ' to the caller.
        If TryGetCommandType(commandText, commandType) = False Then
            Return True
        Else
            Dim preparedText As String = TrimTrailingTerminators(commandText)

            ' Blank text after preparation is handled without calling the database.
            If String.IsNullOrWhiteSpace(preparedText) Then
                Return Me.HandleEmptyCommand(commandType)
            Else
                Return Await Me.ExecuteCommandAsync(preparedText, commandType)
            End If
        End If

    End Function

    ''' <summary>SELECT and WITH give SelectCommand, UPDATE UpdateCommand, DELETE DeleteCommand, from the first keyword after any leading comments; any other text gives Unknown and False.</summary>
    Friend Shared Function TryGetCommandType(commandText As String, ByRef commandType As QueryCommandType) As Boolean
        Select Case GetFirstKeyword(commandText)
            Case "SELECT", "WITH" : commandType = QueryCommandType.SelectCommand
            Case "UPDATE" : commandType = QueryCommandType.UpdateCommand
            Case "DELETE" : commandType = QueryCommandType.DeleteCommand
            Case Else : commandType = QueryCommandType.Unknown : Return False
        End Select
        Return True
    End Function

    ''' <summary>Text that is blank once prepared runs nothing and is reported as no affected rows.</summary>
    Private Function HandleEmptyCommand(commandType As QueryCommandType) As Boolean
        Return ReportAffectedRows(commandType, 0)
    End Function

    Private Async Function ExecuteCommandAsync(queryText As String, commandType As QueryCommandType) As Task(Of Boolean)

        Try
            ' Set before the await so the status shows while the command runs.
            Me.statusLabel.Text = Localizer.Translate(StringTable.ReadString(78973), StringTable.ReadString(79014))
            Dim affectedRows As Long = Await Me._runningQuery.ExecuteNonQueryAsync(Me._connection, queryText)
            Return Me.ReportAffectedRows(commandType, affectedRows)

        Catch ex As OperationCanceledException
            Throw

        Catch ex As Exception
            SharedTaskDialog.MsgOk(String.Format(CultureInfo.CurrentCulture, Localizer.Translate(StringTable.ReadString(79071), StringTable.ReadString(79118)), ex.Message), SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Localizer.Translate(StringTable.ReadString(79318), StringTable.ReadString(79363)), Me)
            Return False
        End Try

    End Function

    ''' <summary>Shows the affected row count in the status bar and in a message, and returns True so the caller goes on.</summary>
    Private Function ReportAffectedRows(commandType As QueryCommandType, affectedRows As Long) As Boolean
        Dim message = String.Format(Localizer.Translate(StringTable.ReadString(78742), StringTable.ReadString(78767)), affectedRows.ToString(StringTable.ReadString(63094)))
        statusLabel.Text = message
        SharedTaskDialog.MsgOk(message, SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.Translate(StringTable.ReadString(78810), StringTable.ReadString(78847)), Me)
        Return True
    End Function

End Class

Friend NotInheritable Class Fnv1aHash

    Friend Shared Function ComputeHash(ByVal text As String) As UInt32

        Dim hash As UInt32 = &H811C9DC5UI

        ' Null text hashes to the FNV-1a offset basis, 2166136261; otherwise each UTF-16 char
        ' is mixed in, not its bytes.
        If (Not text Is Nothing) Then

            For index As Integer = 0 To text.Length - 1
                hash = (CUInt(Strings.AscW(text.Chars(index))) Xor hash) * &H1000193UI
            Next
        End If

        Return hash

    End Function

End Class

Friend Enum SwitchState
    Off = 0
    [On] = 1
End Enum

Friend Enum AccessMode
    [ReadOnly] = 0
    ReadWrite = 1
End Enum
