#Region "Imports"

Option Strict On

Imports System.Windows.Forms

#End Region


Partial Friend NotInheritable Class QueryDesignerForm
	Inherits Form

	Private Async Function RunQueryAsync() As Task
		Dim command = QueryCommandBuilder.BuildCommand(_query, _connection.Dialect)
		' AndAlso shows this prompt only for a command without filters; any answer other than Yes
		' stops here.
		If Not QueryCommandBuilder.HasFilters(_query) AndAlso IxviVik.SharedTaskDialog.MsgYesNo("Execute SQL?", IxviVik.SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseNo, "Question: Asking User", IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me) <> IxviVik.SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes Then
			statusLabel.Text = "Cancelled by User"
			Exit Function
		End If
		' Each run replaces the previous CancellableQuery before confirmation, even when the user
		' then cancels.
		_runningQuery = New CancellableQuery()
		If Not Await CheckCountAsync(command, _query.CommandType) Then
			statusLabel.Text = "Cancelled by User"
			Exit Function
		End If
		' Runs only after both checks pass.
		Dim affectedRecords As Integer = Await _runningQuery.ExecuteNonQueryAsync(_connection, command.CommandSql)

		ReportAffectedRows(_query.CommandType, affectedRecords)
    End Function
	
End Class
