' Stand-in for KeyhouseData.KHData, the practice system's data layer, which no registry serves.
' It runs the named stored procedure over OLE DB on the database that the connection string in
' the environment variable SELNETRA_CONNECTION names, by default SQL Server on this machine.
Namespace KeyhouseData

    Public Class KHData

        Private Const DefaultConnection As String = "Provider=SQLOLEDB;Data Source=localhost;Initial Catalog=SelneTra;Integrated Security=SSPI"

        Private ReadOnly oConnection As New OleDbConnection(If(Environment.GetEnvironmentVariable("SELNETRA_CONNECTION"), DefaultConnection))

        Public Function ExecuteNonQuery(ByVal sProcedure As String, ByVal oParams As OleDbParameter()) As Integer
            Using oCommand As OleDbCommand = NewCommand(sProcedure, oParams)
                Return oCommand.ExecuteNonQuery()
            End Using
        End Function

        Public Function FillDataTable(ByVal sProcedure As String, ByVal oParams As OleDbParameter()) As DataTable
            Dim oTable As New DataTable
            Using oCommand As OleDbCommand = NewCommand(sProcedure, oParams), oAdapter As New OleDbDataAdapter(oCommand)
                oAdapter.Fill(oTable)
            End Using
            Return oTable
        End Function

        Public Sub CloseConnection()
            oConnection.Close()
        End Sub

        ' OLE DB binds stored procedure parameters by position, so they are added in the given order.
        Private Function NewCommand(ByVal sProcedure As String, ByVal oParams As OleDbParameter()) As OleDbCommand
            If oConnection.State <> ConnectionState.Open Then oConnection.Open()
            Dim oCommand As New OleDbCommand(sProcedure, oConnection) With {.CommandType = CommandType.StoredProcedure}
            oCommand.Parameters.AddRange(oParams)
            Return oCommand
        End Function

    End Class

End Namespace
