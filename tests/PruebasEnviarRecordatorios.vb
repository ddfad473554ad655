Imports ServicioCorreos

''' <summary>
''' Tests of EnviarRecordatorios. Each one clears clients, appointments, vouchers and contacts
''' through Preparar, so only rows tagged with this instance's u can be mailed.
''' </summary>
Public Class PruebasEnviarRecordatorios
    Private ReadOnly bd As Utilidades.ConexionBD = NuevaBD()
    ''' <summary>
    ''' u is stored as the client's second name column and appears in every address, so Correos(…,
    ''' u) finds only this test's mail, and the client's name reads "Cliente " &amp; u.
    ''' </summary>
    Private ReadOnly u As String = Unico()

    ''' <summary>Sin clientes, citas ni bonos de otras pruebas; cada proceso activo con su plazo.</summary>
    Private Sub Preparar(cumple As Integer, citas As Integer, bonos As Integer)
        Parametros("clinica")
        Valor("delete from Belvetix_Clientes; delete from Belvetix_Clientes_Citas; delete from Belvetix_Bono; delete from Belvetix_Contactos")
        Valor("insert into Belvetix_Contactos (nombre_contacto, firma, activo) values (@p0, 'La clínica', true)", "Dra. " & u)
        Valor("update registro_ejecuciones set activo = true, cada = case proceso when 'msgrecordatorioscumple' then @p0 when 'msgrecordatorioscitas' then @p1 else @p2 end", cumple, citas, bonos)
        ' Belvetix_correos_mkt is reset to one row for the account 'clinica' with both counters at
        ' 0. A successful recordatorio is expected to raise correosmkt to 1.
        Valor("delete from Belvetix_correos_mkt; insert into Belvetix_correos_mkt values ('clinica', 0, 0)")
    End Sub

    Private Function Email(codigo As Integer) As String
        Return u & codigo & "@correo.example"
    End Function

    Private Sub Cliente(codigo As Integer, nacimiento As Date, Optional email As String = Nothing, Optional deshabilitado As Boolean = False)
        Valor("insert into Belvetix_Clientes values (@p0, 'Cliente', @p1, @p2, @p3, @p4)", codigo, u, If(email, Me.Email(codigo)), nacimiento, deshabilitado)
    End Sub

    Private Function Destinatarios() As String()
        ' From each matching mail this takes the text after the first "X-RcptTo: " up to the next
        ' line feed, which gives one recipient string per message.
        Return Correos(587, u).Select(Function(c) c.Split({"X-RcptTo: "}, StringSplitOptions.None)(1).Split(ChrW(10))(0)).ToArray()
    End Function

    <Fact>
    Public Sub enviarRecordatorios_solo_envia_el_dia_marcado_y_pasa_la_fecha_a_manana()
        ' cada 0 for birthdays means a client born exactly 30 years ago today is due today. No
        ' appointments or vouchers exist, so any mail can only be this birthday greeting.
        Preparar(0, 1, 30)
        Cliente(1, Date.Today.AddYears(-30))
        Dim fecha As String = "select fecha1 from registro_ejecuciones where proceso = 'msgrecordatorios'"

        ' With fecha1 set to yesterday, nothing is sent, but fecha1 must still move on to
        ' tomorrow.
        Valor("update registro_ejecuciones set fecha1 = @p0 where proceso = 'msgrecordatorios'", Date.Today.AddDays(-1))
        Call New EnviarRecordatorios(bd).enviarRecordatorios()
        Assert.Empty(Correos(587, u))
        Assert.Equal(Date.Today.AddDays(1), Valor(fecha))

        Valor("update registro_ejecuciones set fecha1 = @p0 where proceso = 'msgrecordatorios'", Date.Today)
        Call New EnviarRecordatorios(bd).enviarRecordatorios()
        Assert.Equal({Email(1)}, Destinatarios())
        Assert.Contains("Dra. " & u, Correos(587, u).Single())
        Assert.Equal(Date.Today.AddDays(1), Valor(fecha))
    End Sub

    <Fact>
    Public Sub EnviarRecordatorioCumple_solo_a_clientes_habilitados_con_correo_valido()
        Preparar(3, 1, 30)
        ' A birthday three days ahead matches the plazo of 3. Client 4 is one day later, 2 is
        ' disabled and 3 has an address with no dot in the domain. Together with 277, all four
        ' must receive nothing.
        Dim cumple As Date = Date.Today.AddDays(3).AddYears(-40)
        Cliente(1, cumple)
        Cliente(277, cumple)
        Cliente(2, cumple, deshabilitado:=True)
        Cliente(3, cumple, u & "@sinpunto")
        Cliente(4, cumple.AddDays(1))
        Dim antes As Integer = Creditos("clinica")
        Call New EnviarRecordatorios(bd).EnviarRecordatorioCumple()
        Assert.Equal({Email(1)}, Destinatarios())
        Assert.Equal(antes - 1, Creditos("clinica"))
    End Sub

    <Fact>
    Public Sub EnviarRecordatorioCitas_solo_citas_del_dia_ni_hechas_ni_atendidas()
        Preparar(0, 1, 30)
        For codigo As Integer = 1 To 4
            ' The birthdays fall five days from now, so with cada 0 the birthday check cannot send
            ' to these clients.
            Cliente(codigo, Date.Today.AddYears(-20).AddDays(5))
        Next
        Dim manana As Date = Date.Today.AddDays(1)
        ' With a plazo of 1 day, only the tomorrow appointments count. Client 2's is marked true
        ' in the fourth column and client 3's has the fifth column set, so only client 1 is due;
        ' client 4's falls the day after.
        Valor("insert into Belvetix_Clientes_Citas values (1, @p0, '10:30', false, null), (2, @p0, '11:00', true, null), (3, @p0, '12:00', false, @p0), (4, @p1, '13:00', false, null)", manana, manana.AddDays(1))
        Call New EnviarRecordatorios(bd).EnviarRecordatorioCitas()
        Assert.Equal({Email(1)}, Destinatarios())
    End Sub

    <Fact>
    Public Sub EnviarRecordatorioBonos_solo_bonos_que_caducan_en_el_plazo()
        Preparar(0, 1, 30)
        Cliente(1, Date.Today.AddYears(-20).AddDays(5))
        Cliente(2, Date.Today.AddYears(-20).AddDays(5))
        ' With a plazo of 30, the voucher ending in exactly 30 days is due and the one ending in
        ' 29 is not, so the match is on the exact day.
        Valor("insert into Belvetix_Bono values (1, @p0), (2, @p1)", Date.Today.AddDays(30), Date.Today.AddDays(29))
        Call New EnviarRecordatorios(bd).EnviarRecordatorioBonos()
        Assert.Equal({Email(1)}, Destinatarios())
    End Sub

    <Fact>
    Public Sub EnviarCorreoRecordatorio_envia_por_el_25_gasta_un_credito_y_lo_registra()
        Preparar(0, 1, 30)
        Dim adjunto As String = Archivo(u & ".txt", "adjunto")
        Dim antes As Integer = Creditos("clinica")
        ' This constructor takes the sender, password and server directly. The message must land
        ' in the port 25 folder, not in 587 as with EnviarCorreo.
        Dim recordatorio As New EnviarRecordatorios(bd, "Clínica", CorreoClinica, "clave", "mail.mensajeria.example", u, "<p>Hola</p>", Email(1), New List(Of String) From {adjunto})
        Assert.Equal(-1, recordatorio.EnviarCorreoRecordatorio())
        Assert.Contains(u & ".txt", Correos(25, u).Single())
        Archivo(u & ".txt", "otro")
        Assert.Equal(antes - 1, Creditos("clinica"))
        Assert.Equal(antes - 1, recordatorio.CorreosDisponibles())
        Assert.Equal(1, Valor("select correosmkt from Belvetix_correos_mkt"))
        Assert.Equal(1L, Valor("select count(*) from Belvetix_Registro_correos where destinatario = @p0", Email(1)))

        ' Moving the stored account to sincreditos makes the next send show a box and return 0.
        ' The folder must still hold only the first message.
        Valor("update Belvetix_correos_mkt set identificador_correos = 'sincreditos'")
        Dim resultado As Integer
        Assert.True(ConAviso(Sub() resultado = New EnviarRecordatorios(bd, "Clínica", CorreoClinica, "clave", "mail.mensajeria.example", u, "<p>Hola</p>", Email(2), Nothing).EnviarCorreoRecordatorio()))
        Assert.Equal(0, resultado)
        Assert.Single(Correos(25, u))
    End Sub

    <Fact>
    Public Sub EnviarSendGridPromo_envia_por_el_25_sin_gastar_ni_registrar()
        Preparar(0, 1, 30)
        Dim antes As Integer = Creditos("clinica")
        ' The promotional send goes through port 25 like the reminder, but must neither spend a
        ' service credit nor add a Belvetix_Registro_correos row.
        Assert.Equal(-1, New EnviarRecordatorios(bd, "Clínica", CorreoClinica, "clave", "mail.mensajeria.example", u, "<p>Promo</p>", Email(1), Nothing).EnviarSendGridPromo())
        Assert.Single(Correos(25, u))
        Assert.Equal(antes, Creditos("clinica"))
        Assert.Equal(0L, Valor("select count(*) from Belvetix_Registro_correos where destinatario = @p0", Email(1)))
    End Sub

    <Fact>
    Public Sub Lecturas_y_registro_de_correos()
        Preparar(0, 1, 30)
        Valor("update Belvetix_correos_mkt set correos = 7")
        Cliente(1, Date.Today.AddYears(-20))
        ' The next Codigo is read before the insert, because GuardarRegistroCorreos is expected to
        ' use max(Codigo) + 1 and to store the message with its tags stripped.
        Dim siguiente As Integer = Valor("select coalesce(max(Codigo), 0) + 1 from Belvetix_Registro_correos")
        Dim recordatorios As New EnviarRecordatorios(bd)
        Assert.Equal(7, recordatorios.CorreosDisponibles())
        Assert.Equal("clinica", recordatorios.ObtenerIdentificadorCorreos())
        Assert.Equal(Email(1), recordatorios.obtenercorreoCliente(1))
        Assert.Equal("Cliente " & u, recordatorios.obtenernombreCliente(1))
        Assert.Equal("Hola", recordatorios.LimpiarHtml("<p>Hola</p>"))
        recordatorios.GuardarRegistroCorreos("Clínica", Email(1), "Asunto", "<p>Hola</p>", 1, "Cumple")
        Assert.Equal(siguiente, Valor("select Codigo from Belvetix_Registro_correos where destinatario = @p0 and mensaje = 'Hola' and estado = 1", Email(1)))
    End Sub

    <Fact>
    Public Sub Sin_base_de_datos_ningun_envio_devuelve_exito()
        Dim sinBase As New Utilidades.ConexionBD(New Stubs.ConexionSqlServer(Cadena.Replace("clinica", "noexiste")))
        ' A database that does not exist must make both senders return 0 and not the -1 of
        ' success.
        Assert.Equal(0, New EnviarRecordatorios(sinBase, "Clínica", CorreoClinica, "clave", "mail.mensajeria.example", u, "<p>Hola</p>", Email(1), Nothing).EnviarCorreoRecordatorio())
        Assert.Equal(0, New EnviarRecordatorios(sinBase, "Clínica", CorreoClinica, "clave", "mail.mensajeria.example", u, "<p>Promo</p>", Email(1), Nothing).EnviarSendGridPromo())
    End Sub
End Class
