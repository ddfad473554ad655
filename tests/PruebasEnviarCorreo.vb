Imports ServicioCorreos

''' <summary>
''' xUnit tests of EnviarCorreo against the live PostgreSQL database, the credit service and the
''' mail folders read by Comun.Correos. Tests run one at a time because of the assembly attribute in
''' Comun, and each test rewrites Cat_Parametros itself instead of relying on an earlier test.
''' </summary>
Public Class PruebasEnviarCorreo
    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test gets its own
    ''' ConexionBD.
    ''' </summary>
    Private ReadOnly bd As Utilidades.ConexionBD = NuevaBD()

    ''' <summary>
    ''' The count matches the exact destinatario text, so a send to several recipients is looked up
    ''' by the whole comma-joined list, as in the first test.
    ''' </summary>
    Private Function Historial(destinatario As String) As Long
        Return Valor("select count(*) from Historial_correo where destinatario = @p0", destinatario)
    End Function

    <Fact>
    Public Sub EnviarSendGrid_envia_con_adjunto_y_logo_y_gasta_un_credito()
        Parametros("clinica")
        Dim u As String = Unico()
        Dim destinatarios As String = u & "a@correo.example," & u & "b@correo.example"
        Dim adjunto As String = Archivo(u & ".txt", "adjunto")
        Dim logo As String = Archivo(u & ".gif", "GIF89a")
        ' Service credits carry over between tests and runs, so the assertions compare against the
        ' count taken here, minus one, rather than a fixed number.
        Dim antes As Integer = Creditos("clinica")

        Dim correo As New EnviarCorreo(bd, "Clínica", "Asunto" & u, "<img src=""cid:logo_programa"">", destinatarios, New List(Of String) From {adjunto}, logo)
        ' -1 is the success value these tests expect from the send methods; the failure cases
        ' further down expect 0.
        Assert.Equal(-1, correo.EnviarSendGrid())

        ' Single() relies on u being new to this test: Unico gives "p" plus 12 hex digits of a
        ' fresh Guid, so mail left by other tests or earlier runs does not match.
        Dim recibido As String = Correos(587, u).Single()
        Assert.Contains("X-RcptTo: " & u & "a@correo.example, " & u & "b@correo.example", recibido)
        Assert.Contains("Asunto" & u, recibido)
        Assert.Contains(u & ".txt", recibido)
        ' This captures the Content-ID of the image/gif part. The next assertion then requires a
        ' cid: reference to that same ID in the message, which ties the logo file to the
        ' cid:logo_programa in the body.
        Dim logoIncrustado As String = Text.RegularExpressions.Regex.Match(recibido, "content-type: image/gif\s+[^<]*content-ID: <(\w+)>").Groups(1).Value
        Assert.Contains("cid:" & logoIncrustado, recibido)
        Assert.Equal(antes - 1, Creditos("clinica"))
        Assert.Equal(1, Historial(destinatarios))
        ' Enviado el correo, el adjunto queda libre.
        Archivo(u & ".txt", "otro")
    End Sub

    <Fact>
    Public Sub EnviarRecordatorio_envia_y_gasta_un_credito()
        Parametros("clinica")
        Dim u As String = Unico()
        Dim antes As Integer = Creditos("clinica")
        ' This send passes Nothing for the attachment list, unlike the SendGrid test, which gives
        ' a list.
        Assert.Equal(-1, New EnviarCorreo(bd, "Clínica", u, "<p>Hola</p>", u & "@correo.example", Nothing).EnviarRecordatorio())
        Assert.Single(Correos(587, u))
        Assert.Equal(antes - 1, Creditos("clinica"))
    End Sub

    <Fact>
    Public Sub EnviarSendGridPromo_gasta_el_credito_en_la_base_y_no_en_el_servicio()
        Parametros("clinica")
        Dim u As String = Unico()
        Dim antes As Integer = Creditos("clinica")
        Dim correo As New EnviarCorreo(bd, "Clínica", u, "<p>Promo</p>", u & "@correo.example", Nothing)
        Assert.Equal(-1, correo.EnviarSendGridPromo())
        Assert.Single(Correos(587, u))
        ' Parametros stores 100 local mails, so one promotional send is expected to leave 99 in
        ' the database while the service count stays at antes.
        Assert.Equal(99, correo.CorreosDisponibles())
        Assert.Equal(antes, Creditos("clinica"))
        Assert.Equal(1, Historial(u & "@correo.example"))
    End Sub

    <Fact>
    Public Sub EnviarAsistencia_envia_sin_creditos_ni_historial_con_el_remitente_de_reserva()
        Parametros("sincreditos")
        Dim u As String = Unico()
        ' CargarDatos is not called here, and the sender is expected to be the fixed fallback
        ' address. Lecturas_de_Cat_Parametros calls CargarDatos first and then expects the mail
        ' stored in Cat_Parametros as the sender.
        Call New EnviarCorreo(bd, "Clínica", u, "<p>Asistencia</p>", u & "@correo.example", Nothing).EnviarAsistencia()
        Assert.Contains("X-MailFrom: agenciadenoticia@agencia.example", Correos(587, u).Single())
        Assert.Equal(0, Historial(u & "@correo.example"))
    End Sub

    <Fact>
    Public Sub Lecturas_de_Cat_Parametros()
        Dim u As String = Unico()
        Parametros("clinica", u & "@clinica.example", "/logos/logo.gif")
        Dim correo As New EnviarCorreo(bd, "Clínica", u, "<p>Hola</p>", u & "@correo.example", Nothing)
        Assert.Equal("/logos/logo.gif", correo.ImagenEmail(bd))
        Assert.Equal(100, correo.CorreosDisponibles())
        Assert.Equal("clinica", correo.ObtenerIdentificadorCorreos())
        correo.CargarDatos()
        correo.EnviarAsistencia()
        Assert.Contains("X-MailFrom: " & u & "@clinica.example", Correos(587, u).Single())
    End Sub

    <Fact>
    Public Sub GuardarRegistroCorreos_escribe_el_estado_y_el_texto_sin_etiquetas_cortado_a_1500()
        Dim u As String = Unico()
        ' The next id is worked out before the insert, because GuardarRegistroCorreos is expected
        ' to use max(id_historial) + 1 (1 on an empty table). This only holds while no other test
        ' writes to the table at the same time.
        Dim siguiente As Integer = Valor("select coalesce(max(id_historial), 0) + 1 from Historial_correo")
        Dim correo As New EnviarCorreo(bd, "Clínica", u, "", u, Nothing)
        Assert.Equal("ac", correo.LimpiarHtml("a<b>c"))
        ' The message is 2000 x's inside <p>; with the tags stripped it is 2000 characters, and
        ' the stored mensaje must be the first 1500.
        correo.GuardarRegistroCorreos("Clínica", u, "Asunto", "<p>" & New String("x"c, 2000) & "</p>", 1)
        Assert.Equal(siguiente, Valor("select id_historial from Historial_correo where destinatario = @p0", u))
        Assert.Equal(1, Valor("select estado from Historial_correo where destinatario = @p0", u))
        Assert.Equal(New String("x"c, 1500), Valor("select mensaje from Historial_correo where destinatario = @p0", u))
    End Sub

    <Fact>
    Public Sub Sin_creditos_no_se_envia_ni_se_gasta_y_EnviarSendGrid_avisa()
        Parametros("sincreditos")
        Dim u As String = Unico()
        ' With no credits, EnviarRecordatorio still returns -1, shows no message box and sends
        ' nothing (the assertions below check that no mail arrived).
        Assert.Equal(-1, New EnviarCorreo(bd, "Clínica", u, "<p>Hola</p>", u & "@correo.example", Nothing).EnviarRecordatorio())
        Dim resultado As Integer
        Assert.True(ConAviso(Sub() resultado = New EnviarCorreo(bd, "Clínica", u, "<p>Hola</p>", u & "@correo.example", Nothing).EnviarSendGrid()))
        Assert.Equal(-1, resultado)
        Assert.Empty(Correos(587, u))
        Assert.Equal(0, Creditos("sincreditos"))
    End Sub

    <Fact>
    Public Sub Destinatario_mal_formado_o_adjunto_que_falta_no_envia_ni_gasta()
        Parametros("clinica")
        Dim u As String = Unico()
        Dim antes As Integer = Creditos("clinica")
        ' A malformed recipient and a missing attachment file both give 0, and neither may spend a
        ' credit.
        Assert.Equal(0, New EnviarCorreo(bd, "Clínica", u, "<p>Hola</p>", "no es un correo", Nothing).EnviarSendGrid())
        Dim faltante As New List(Of String) From {"/no/existe/" & u & ".pdf"}
        Assert.Equal(0, New EnviarCorreo(bd, "Clínica", u, "<p>Hola</p>", u & "@correo.example", faltante).EnviarSendGrid())
        Assert.Empty(Correos(587, u))
        Assert.Equal(antes, Creditos("clinica"))
    End Sub

    <Fact>
    Public Sub Sin_base_de_datos_ningun_envio_devuelve_exito()
        Dim u As String = Unico()
        ' Cadena holds "clinica" only in Database=clinica, so this points the same server at a
        ' database named noexiste.
        Dim sinBase As New Utilidades.ConexionBD(New Stubs.ConexionSqlServer(Cadena.Replace("clinica", "noexiste")))
        Dim correo As New EnviarCorreo(sinBase, "Clínica", u, "<p>Hola</p>", u & "@correo.example", Nothing)
        Assert.Equal(0, correo.EnviarSendGrid())
        Assert.Equal(0, correo.EnviarRecordatorio())
        Assert.Equal(0, correo.EnviarSendGridPromo())
    End Sub
End Class
