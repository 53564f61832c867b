Imports System.Configuration
Imports MySqlConnector

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Runs the business classes' SQL on the lab database (connection string LabDb in Web.config).
    ''' Parameters come as name, value pairs: "@ho", hoCode, "@lb", lbCode.
    ''' </summary>
    Friend Module LabDatabase

        Private Function Prepare(ByVal connection As MySqlConnection, ByVal sql As String, ByVal parameters() As Object) As MySqlCommand
            Dim command As New MySqlCommand(sql, connection)
            For i As Integer = 0 To parameters.Length - 2 Step 2
                command.Parameters.AddWithValue(CStr(parameters(i)), If(parameters(i + 1), DBNull.Value))
            Next
            Return command
        End Function

        ''' <summary>
        ''' Every helper opens its own connection and disposes it with Using. Consecutive calls,
        ''' such as SaveUpdateBlockPrint's DELETE, INSERT and UPDATE, therefore run on separate
        ''' connections and are not one transaction.
        ''' </summary>
        Private Function Open() As MySqlConnection
            Dim connection As New MySqlConnection(ConfigurationManager.ConnectionStrings("LabDb").ConnectionString)
            connection.Open()
            Return connection
        End Function

        Public Function GetTable(ByVal sql As String, ByVal ParamArray parameters() As Object) As DataTable
            Dim table As New DataTable
            Using connection As MySqlConnection = Open(), adapter As New MySqlDataAdapter(Prepare(connection, sql, parameters))
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>
        ''' ExecuteScalar gives the first column of the first row. It gives Nothing when no row
        ''' comes back and DBNull when the value is NULL, which is why callers such as
        ''' GetLabBackdaysParameter test for both.
        ''' </summary>
        Public Function GetValue(ByVal sql As String, ByVal ParamArray parameters() As Object) As Object
            Using connection As MySqlConnection = Open(), command As MySqlCommand = Prepare(connection, sql, parameters)
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Returns the number of rows that the statement changed.</summary>
        Public Function Execute(ByVal sql As String, ByVal ParamArray parameters() As Object) As Integer
            ' The affected-row count is the only success signal. Callers treat a count above 0 as
            ' success.
            Using connection As MySqlConnection = Open(), command As MySqlCommand = Prepare(connection, sql, parameters)
                Return command.ExecuteNonQuery()
            End Using
        End Function
    End Module
End Namespace
