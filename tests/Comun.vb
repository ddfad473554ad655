Imports System.IO
Imports System.ServiceModel
Imports Npgsql
Imports ServicioCorreos.ServicioCorreosWCF

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lo que las pruebas comparten: la base de datos, los buzones y el servicio de créditos de los
''' sustitutos que arranca stubs/iniciar.
''' </summary>
Public Module Comun
    Public Const Cadena As String = "Host=127.0.0.1;Port=5433;Username=postgres;Database=clinica"
    Public Const CorreoClinica As String = "clinica@clinica.example"

    Public Function NuevaBD() As Utilidades.ConexionBD
        Return New Utilidades.ConexionBD(New Stubs.ConexionSqlServer(Cadena))
    End Function

    Public Function Valor(sql As String, ParamArray valores As Object()) As Object
        Using conexion As New NpgsqlConnection(Cadena)
            conexion.Open()
            Using cmd As New NpgsqlCommand(sql, conexion)
                For i As Integer = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, valores(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Cat_Parametros con una sola fila: la cuenta de créditos dada y 100 correos locales.</summary>
    Public Sub Parametros(cuenta As String, Optional mail As String = CorreoClinica, Optional rutaImagen As String = "")
        Valor("delete from Cat_Parametros; insert into Cat_Parametros values (@p0, @p1, @p2, 100)", cuenta, mail, rutaImagen)
    End Sub

    Public Function Unico() As String
        Return "p" & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>Un archivo temporal con el nombre y el contenido dados; devuelve su ruta.</summary>
    Public Function Archivo(nombre As String, contenido As String) As String
        Dim ruta As String = Path.Combine(Path.GetTempPath(), nombre)
        File.WriteAllText(ruta, contenido)
        Return ruta
    End Function

    ''' <summary>Los correos que guardó el servidor del puerto dado y que contienen el texto.</summary>
    Public Function Correos(puerto As Integer, texto As String) As String()
        Return Directory.GetFiles("/tmp/servicio-correos/correos/" & puerto & "/new").
            Select(Function(f) File.ReadAllText(f)).Where(Function(c) c.Contains(texto)).ToArray()
    End Function

    Public Function Creditos(cuenta As String) As Integer
        Dim factory As New ChannelFactory(Of IService1)(New BasicHttpBinding(), "http://localhost/Service1.svc")
        Return factory.CreateChannel().CorreosDisponibles(cuenta)
    End Function

    ''' <summary>
    ''' Ejecuta la acción y cierra con Enter el cuadro de mensaje que muestre (su botón OK);
    ''' devuelve si apareció alguno.
    ''' </summary>
    Public Function ConAviso(accion As Action) As Boolean
        Dim teclas As Process = Process.Start("bash", "-c ""until xdotool search --onlyvisible --name '^OK$' > /dev/null; do sleep 0.3; done; xdotool key Return""")
        accion()
        ' El cuadro deja en el hilo el contexto de Windows Forms, que bajo Mono bloquea las llamadas WCF siguientes.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Dim visto As Boolean = teclas.WaitForExit(2000)
        If Not visto Then teclas.Kill()
        Return visto
    End Function
End Module
