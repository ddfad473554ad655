' Stand-in for the clinic's SQL Server connection: a DbConnection over PostgreSQL (Npgsql) that
' rewrites the few T-SQL forms the library sends (select TOP n, convert(varchar, x, 103), exec)
' before handing each statement on.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql

Public Class ConexionSqlServer
    Inherits DbConnection

    Private ReadOnly conexion As NpgsqlConnection

    Public Sub New(cadena As String)
        conexion = New NpgsqlConnection(cadena)
    End Sub

    Public Shared Function Traducir(sql As String) As String
        sql = Regex.Replace(sql, "^\s*select\s+top\s+(\d+)\s+(.*?)\s*;?\s*$", "select $2 limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        sql = Regex.Replace(sql, "convert\(\s*varchar\s*,\s*([^,]+?)\s*,\s*103\s*\)", "to_char($1, 'DD/MM/YYYY')", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "^\s*exec\s+(\w+)\s*(.*?)\s*;?\s*$", "call $1($2)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    Public Overrides Property ConnectionString As String
        Get
            Return conexion.ConnectionString
        End Get
        Set(value As String)
            conexion.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return conexion.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return conexion.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return conexion.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return conexion.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        conexion.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Sub Open()
        conexion.Open()
    End Sub

    Public Overrides Sub Close()
        conexion.Close()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return conexion.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New ComandoSqlServer(conexion.CreateCommand())
    End Function

    ''' <summary>A command whose text is rewritten as it is set; all else goes to Npgsql's.</summary>
    Private Class ComandoSqlServer
        Inherits DbCommand

        Private ReadOnly comando As NpgsqlCommand

        Public Sub New(comando As NpgsqlCommand)
            Me.comando = comando
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return comando.CommandText
            End Get
            Set(value As String)
                ' The text is stored already rewritten by Traducir, so reading CommandText back
                ' gives the PostgreSQL form, unlike SqlCommand, which returns the text exactly as
                ' it was set.
                comando.CommandText = Traducir(value)
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return comando.CommandTimeout
            End Get
            Set(value As Integer)
                comando.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return comando.CommandType
            End Get
            Set(value As CommandType)
                comando.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean
            Get
                Return comando.DesignTimeVisible
            End Get
            Set(value As Boolean)
                comando.DesignTimeVisible = value
            End Set
        End Property

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return comando.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                comando.UpdatedRowSource = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return comando.Connection
            End Get
            Set(value As DbConnection)
                ' Assigning a connection throws NotSupportedException here, whereas SqlCommand
                ' accepts a new connection; each command stays bound to the Npgsql connection it
                ' was created from.
                Throw New NotSupportedException()
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return comando.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return comando.Transaction
            End Get
            Set(value As DbTransaction)
                comando.Transaction = value
            End Set
        End Property

        Public Overrides Sub Cancel()
            comando.Cancel()
        End Sub

        Public Overrides Sub Prepare()
            comando.Prepare()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Return comando.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return comando.ExecuteScalar()
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return comando.CreateParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return comando.ExecuteReader(behavior)
        End Function
    End Class
End Class
