' Stand-in for the OLE DB provider, which Mono does not implement. It is compiled
' with the site where it is not built on Windows, and hands the work on to
' MySqlConnector, which sends the SQL with its ? placeholders as they are.
' Only the members that Response.aspx.vb calls are here.
Namespace Global.System.Data.OleDb

	Public Class OleDbConnection
		Friend ReadOnly Connection As MySqlConnector.MySqlConnection

		Public Sub New(ByVal connectionString As String)
			Connection = New MySqlConnector.MySqlConnection(connectionString)
		End Sub

		Public Sub Open()
			Connection.Open()
		End Sub

		Public Sub Close()
			Connection.Close()
		End Sub
	End Class

	Public Class OleDbParameter
		Friend ReadOnly Value As Object

		' OLE DB parameters are positional: the name is not used
		Public Sub New(ByVal name As String, ByVal value As Object)
			Me.Value = value
		End Sub
	End Class

	Public Class OleDbCommand
		Public Connection As OleDbConnection
		Public CommandType As CommandType
		Public CommandText As String
		Public ReadOnly Parameters As New List(Of OleDbParameter)
	End Class

	Public Class OleDbDataAdapter
		Private ReadOnly selectCommand As OleDbCommand

		Public Sub New(ByVal command As OleDbCommand)
			selectCommand = command
		End Sub

		Public Function Fill(ByVal dataSet As DataSet) As Integer
			Using command As New MySqlConnector.MySqlCommand(selectCommand.CommandText, selectCommand.Connection.Connection)
				command.CommandType = selectCommand.CommandType
				For Each parameter As OleDbParameter In selectCommand.Parameters
					command.Parameters.Add(New MySqlConnector.MySqlParameter With {.Value = parameter.Value})
				Next
				Return New MySqlConnector.MySqlDataAdapter(command).Fill(dataSet)
			End Using
		End Function
	End Class

End Namespace
