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

    Private Async Function ExecuteCommandAsync(queryText As String, commandType As QueryCommandType) As Task(Of Boolean)

        Try
            ' Set before the await so the status shows while the command runs.
            Me.statusLabel.Text = Localizer.Translate(StringTable.ReadString(78973), StringTable.ReadString(79014))
            Dim affectedRows As Long = Await Me._persistedLayout.ExecuteNonQueryAsync(Me._connection, queryText)
            Return Me.ReportAffectedRows(commandType, affectedRows)

        Catch ex As OperationCanceledException
            Throw

        Catch ex As Exception
            SharedTaskDialog.MsgOk(String.Format(CultureInfo.CurrentCulture, Localizer.Translate(StringTable.ReadString(79071), StringTable.ReadString(79118)), ex.Message), SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Localizer.Translate(StringTable.ReadString(79318), StringTable.ReadString(79363)), Me)
            Return False
        End Try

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
