Imports System.Data.Common

Namespace Global.Utilidades

    ''' <summary>
    ''' Acceso a la base de datos de la clínica sobre la conexión ADO.NET que entrega el programa.
    ''' </summary>
    Public Class ConexionBD
        Public _conexion As DbConnection

        Public Sub New(conexion As DbConnection)
            _conexion = conexion
        End Sub

        Private Function Comando(sql As String) As DbCommand
            If _conexion.State = ConnectionState.Closed Then
                _conexion.Open()
            End If
            Dim cmd As DbCommand = _conexion.CreateCommand()
            cmd.CommandText = sql
            Return cmd
        End Function

        Public Function ConsultaBD_DataTableReader(sql As String) As DataTableReader
            Dim tabla As New DataTable
            Using cmd As DbCommand = Comando(sql), rs As DbDataReader = cmd.ExecuteReader()
                tabla.Load(rs)
            End Using
            Return tabla.CreateDataReader()
        End Function

        Public Function GrabacionBD(sql As String) As Integer
            Using cmd As DbCommand = Comando(sql)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Ejecuta la sentencia; un fallo no se propaga para no detener el envío que la sigue.
        ''' </summary>
        Public Sub Update_BD_Local(tabla As String, sentencia As String, campo As String, remoto As Boolean, proceso As String, replicar As Boolean, valor1 As String, valor2 As String, valor3 As String, codigo As Integer)
            Try
                GrabacionBD(sentencia)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Recibe una sentencia insert completa, o una lista de valores acabada en coma que se
        ''' inserta como una fila de tabla.
        ''' </summary>
        Public Sub Insert_BD_Local(tabla As String, datos As String, Optional campo As String = "", Optional remoto As Boolean = False, Optional proceso As String = "")
            If datos.EndsWith(",") Then
                datos = "insert into " & tabla & " values (" & datos.Substring(0, datos.Length - 1) & ")"
            End If
            Try
                GrabacionBD(datos)
            Catch ex As Exception
            End Try
        End Sub
    End Class

End Namespace
