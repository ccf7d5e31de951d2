' Wraps SQL Server access in overloads that each open their own connection from a connection
' string, run one text query or stored procedure with an optional parameter array and command
' timeout, and close the connection again. Overloads without an output argument run a non-query,
' while those with a ByRef DataTable or DataSet fill it through a data adapter. Every call reports
' success as a Boolean instead of throwing. The failure message goes into the public _dbError
' field, which the next call on the same instance clears, so read it right after a False result.
Imports System.Data.SqlClient

Public Class dataBase

#Region "Error"
    ''' <summary>
    ''' Holds the last failure message of this instance, with single and double quotes removed, and
    ''' is empty after a successful call. Every method writes it, so concurrent calls on one
    ''' instance overwrite each other's message.
    ''' </summary>
    Public _dbError As String = String.Empty
#End Region

#Region "Ejecución de querys"
    ''' <summary>
    ''' Runs a text command that returns no rows. The timeout is in seconds and defaults to 30. Any
    ''' exception, including a bad connection string or a failed Open, gives False rather than
    ''' propagating.
    ''' </summary>
    Public Function SqlExecuteQuery(ByVal connection As String, ByVal query As String, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        ' Cleared before work starts so a stale message from an earlier call never survives a
        ' success.
        _dbError = String.Empty

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.Text
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = query
            sqlcom.ExecuteNonQuery()
            sqlcon.Close()
            SqlExecuteQuery = True
        Catch ex As Exception
            ' Example: a message of Invalid object name 'dbo.T'. is stored as Invalid object name
            ' dbo.T.
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            ' Close is permitted on a connection that never opened, so this runs even when Open
            ' itself threw.
            sqlcon.Close()
            SqlExecuteQuery = False
        End Try
    End Function

    ''' <summary>
    ''' Same as the plain overload but binds params first, so values reach the server separately
    ''' from the query text. An empty array adds nothing, and a Nothing array throws inside the Try
    ''' and yields False.
    ''' </summary>
    Public Function SqlExecuteQuery(ByVal connection As String, ByVal query As String, ByVal params() As SqlParameter, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.Text
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = query
            ' Each SqlParameter object itself joins this command's collection. ADO.NET allows a
            ' parameter in only one collection at a time, so pass new parameter objects for each
            ' call.
            For i As Integer = 0 To params.Length - 1
                sqlcom.Parameters.Add(params(i))
            Next
            sqlcom.ExecuteNonQuery()
            sqlcon.Close()
            SqlExecuteQuery = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteQuery = False
        End Try
    End Function

    ''' <summary>
    ''' Fills a DataTable with the rows of the query's first result set.
    ''' </summary>
    Public Function SqlExecuteQuery(ByVal connection As String, ByVal query As String, ByRef datos As DataTable, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        ' Replaced before the Try, so the caller always gets a new table, never rows appended to
        ' the table it passed in. If the query failed before filling, that table is empty.
        datos = New DataTable

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.Text
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = query
            sqlada.SelectCommand = sqlcom
            ' Fill finds the connection already open and leaves it open, which is why Close still
            ' follows.
            sqlada.Fill(datos)
            sqlcon.Close()
            SqlExecuteQuery = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteQuery = False
        End Try
    End Function

    ''' <summary>
    ''' Parameterized query into a DataTable, combining the parameter binding and the table
    ''' replacement described for the overloads above.
    ''' </summary>
    Public Function SqlExecuteQuery(ByVal connection As String, ByVal query As String, ByVal params() As SqlParameter, ByRef datos As DataTable, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        datos = New DataTable

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.Text
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = query
            For i As Integer = 0 To params.Length - 1
                sqlcom.Parameters.Add(params(i))
            Next
            sqlada.SelectCommand = sqlcom
            sqlada.Fill(datos)
            sqlcon.Close()
            SqlExecuteQuery = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteQuery = False
        End Try
    End Function

    ''' <summary>
    ''' Fills a DataSet so a batch returning several result sets keeps all of them, one table each,
    ''' named Table, Table1 and so on by the adapter. On failure the caller gets an empty DataSet.
    ''' </summary>
    Public Function SqlExecuteQuery(ByVal connection As String, ByVal query As String, ByVal params() As SqlParameter, ByRef datos As DataSet, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        datos = New DataSet

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.Text
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = query
            For i As Integer = 0 To params.Length - 1
                sqlcom.Parameters.Add(params(i))
            Next
            sqlada.SelectCommand = sqlcom
            sqlada.Fill(datos)
            sqlcon.Close()
            SqlExecuteQuery = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteQuery = False
        End Try
    End Function
#End Region

#Region "Ejecución de SP's"
    ''' <summary>
    ''' Calls a stored procedure that takes no arguments, discarding any rows it returns.
    ''' </summary>
    Public Function SqlExecuteSp(ByVal connection As String, ByVal procedure As String, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            ' With StoredProcedure, CommandText must be the procedure name alone, not an EXEC
            ' statement, and arguments can only arrive through parameters.
            sqlcom.CommandType = CommandType.StoredProcedure
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = procedure
            sqlcom.ExecuteNonQuery()
            sqlcon.Close()
            SqlExecuteSp = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteSp = False
        End Try
    End Function

    ''' <summary>
    ''' Stored procedure with no arguments whose first result set fills a new DataTable, replacing
    ''' whatever table the caller passed.
    ''' </summary>
    Public Function SqlExecuteSp(ByVal connection As String, ByVal procedure As String, ByRef datos As DataTable, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        datos = New DataTable

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.StoredProcedure
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = procedure
            sqlada.SelectCommand = sqlcom
            sqlada.Fill(datos)
            sqlcon.Close()
            SqlExecuteSp = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteSp = False
        End Try
    End Function

    ''' <summary>
    ''' Runs a stored procedure with arguments and no result rows. Parameter names must match the
    ''' procedure's declared parameters.
    ''' </summary>
    Public Function SqlExecuteSp(ByVal connection As String, ByVal procedure As String, ByVal params() As SqlParameter, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.StoredProcedure
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = procedure
            ' Output and return-value parameters are written back into these same objects, so the
            ' caller can read them from its own array after a True result.
            For i As Integer = 0 To params.Length - 1
                sqlcom.Parameters.Add(params(i))
            Next
            sqlcom.ExecuteNonQuery()
            sqlcon.Close()
            SqlExecuteSp = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteSp = False
        End Try
    End Function

    ''' <summary>
    ''' Stored procedure with arguments whose first result set becomes the new DataTable.
    ''' </summary>
    Public Function SqlExecuteSp(ByVal connection As String, ByVal procedure As String, ByVal params() As SqlParameter, ByRef datos As DataTable, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        datos = New DataTable

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.StoredProcedure
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = procedure
            For i As Integer = 0 To params.Length - 1
                sqlcom.Parameters.Add(params(i))
            Next
            sqlada.SelectCommand = sqlcom
            sqlada.Fill(datos)
            sqlcon.Close()
            SqlExecuteSp = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteSp = False
        End Try
    End Function

    ''' <summary>
    ''' Stored procedure with arguments whose every result set lands in its own table of the new
    ''' DataSet. On failure the caller gets an empty DataSet and False.
    ''' </summary>
    Public Function SqlExecuteSp(ByVal connection As String, ByVal procedure As String, ByVal params() As SqlParameter, ByRef datos As DataSet, Optional ByVal timeout As Integer = 30) As Boolean
        Dim sqlcon As New SqlClient.SqlConnection
        Dim sqlcom As New SqlClient.SqlCommand
        Dim sqlada As New SqlClient.SqlDataAdapter

        _dbError = String.Empty

        datos = New DataSet

        Try
            sqlcon.ConnectionString = connection
            sqlcon.Open()
            sqlcom.Connection = sqlcon
            sqlcom.CommandType = CommandType.StoredProcedure
            sqlcom.CommandTimeout = timeout
            sqlcom.CommandText = procedure
            For i As Integer = 0 To params.Length - 1
                sqlcom.Parameters.Add(params(i))
            Next
            sqlada.SelectCommand = sqlcom
            sqlada.Fill(datos)
            sqlcon.Close()
            SqlExecuteSp = True
        Catch ex As Exception
            _dbError = ex.Message.Replace("'", "").Replace("""", "")
            sqlcon.Close()
            SqlExecuteSp = False
        End Try
    End Function
#End Region

End Class
