' Ejemplo: la parte del programa de la clínica. Uso: Ejemplo.exe "cadena de conexión" destinatarios
Imports ServicioCorreos

Module Ejemplo
    Sub Main(args As String())
        Dim bd As New Utilidades.ConexionBD(New Stubs.ConexionSqlServer(args(0)))
        Dim correo As New EnviarCorreo(bd, "Clínica de ejemplo", "Prueba de envío", "<p>Hola desde la clínica</p>", args(1), Nothing)
        Console.WriteLine("EnviarSendGrid: " & correo.EnviarSendGrid())
        Dim recordatorios As New EnviarRecordatorios(bd)
        recordatorios.enviarRecordatorios()
        Console.WriteLine("enviarRecordatorios: hecho")
    End Sub
End Module
