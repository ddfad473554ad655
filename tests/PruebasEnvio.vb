Imports ServicioCorreos

''' <summary>
''' Tests of Envio, which gets its server details directly and no ConexionBD, so no credits or
''' history are involved; its mail lands in the port 2525 folder.
''' </summary>
Public Class PruebasEnvio
    <Fact>
    Public Sub Enviar_manda_texto_con_adjunto_por_el_2525()
        Dim u As String = Unico()
        Dim adjunto As String = Archivo(u & ".txt", "adjunto")
        ' Two comma-joined recipients are expected to appear in one message, joined by ", " in
        ' X-RcptTo.
        Dim envio As New Envio("Clínica", CorreoClinica, "clave", "mail.mensajeria.example", u, "Texto", u & "a@correo.example," & u & "b@correo.example", New List(Of String) From {adjunto})
        Assert.True(envio.Enviar())
        Dim recibido As String = Correos(2525, u).Single()
        Assert.Contains("X-RcptTo: " & u & "a@correo.example, " & u & "b@correo.example", recibido)
        Assert.Contains("filename=" & u & ".txt", recibido)
        Archivo(u & ".txt", "otro")
    End Sub

    <Fact>
    Public Sub Enviar_sin_lista_de_adjuntos_avisa_y_devuelve_False()
        Dim u As String = Unico()
        Dim resultado As Boolean = True
        ' A Nothing attachment list must show a message box, return False and send nothing;
        ' resultado starts as True so that the False can only come from Enviar.
        Assert.True(ConAviso(Sub() resultado = New Envio("Clínica", CorreoClinica, "clave", "mail.mensajeria.example", u, "Texto", u & "@correo.example", Nothing).Enviar()))
        Assert.False(resultado)
        Assert.Empty(Correos(2525, u))
    End Sub
End Class
