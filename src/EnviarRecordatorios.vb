Imports Utilidades
Imports System.Net
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.Threading
''' <summary>
''' Sends client reminder e-mails for birthdays, upcoming appointments and expiring vouchers, all
''' read from the database. It also offers two SMTP send routines that ask a remote credit service
''' before each mail.
''' </summary>
Public Class EnviarRecordatorios
    ''' <summary>
    ''' Database access used by every query and update in the class; both constructors supply it.
    ''' </summary>
    Dim bd As ConexionBD
    ''' <summary>
    ''' SMTP account for the generic send routines; it is paired with contraseña as network
    ''' credentials, and only the second constructor sets both.
    ''' </summary>
    Dim email_emisor As String
    Dim contraseña As String
    ''' <summary>
    ''' Smtp del servidor
    ''' </summary>
    ''' <remarks>smtp.gmail.com para gmail</remarks>
    Dim smtp As String
    ''' <summary>
    ''' Lista de los paths completos de los archivos adjuntos al mensaje 
    ''' </summary>
    Dim archivosAdjuntos As List(Of String)
    ''' <summary>
    ''' Subject and HTML body for the generic send routines. EnviarCorreoRecordatorio rewrites
    ''' mensaje when it embeds an inline image, so the field can change after a send.
    ''' </summary>
    Dim mensaje As String
    Dim asunto As String
    ''' <summary>
    ''' Display name on the From address of the generic routines, separate from nombreRemitente,
    ''' which the reminders use.
    ''' </summary>
    Dim nombreCorreo As String
    ''' <summary>
    ''' Receives the constructor's destinatarios string. The generic routines add it only as Bcc,
    ''' and MailAddressCollection.Add accepts a comma-separated list, so one string can hold several
    ''' addresses.
    ''' </summary>
    Dim email_admin As String
    ''' <summary>
    ''' Sender name filled by cargarcontacto. It heads every reminder body and is passed to
    ''' EnviarCorreo; it stays empty until cargarcontacto runs.
    ''' </summary>
    Dim nombreRemitente As String = ""

    Public nomContacto As String = ""
    Public nomProveedor As String = ""

    Dim emailcontacto As String = ""
    ''' <summary>
    ''' Signature loaded by cargarcontacto and appended unchanged at the end of each reminder body,
    ''' so it may carry its own HTML.
    ''' </summary>
    Dim firma As String = ""
    Dim telefono As String = ""
    Dim web As String = ""
    Dim proveedor As String = ""
    Dim emailproveedor As String = ""
    Dim direccion As String = ""
    Dim emailClinica As String = ""
    ''' <summary>
    ''' Status written to the send log; both send routines reset it to 0 before sending and on each
    ''' failure path.
    ''' </summary>
    Dim estatus_correo As Integer
    ''' <summary>
    ''' Credit count returned by the remote service. It keeps its last value when the service
    ''' reports inactive, so on a fresh instance it stays 0 and no mail goes out.
    ''' </summary>
    Dim correolibre As Integer = 0
    ''' <summary>
    ''' Path of the JPEG to embed inline; the send routines use it only when it is longer than 7
    ''' characters.
    ''' </summary>
    Dim imagen As String = ""
    ''' <summary>
    ''' Passed to the log as the tipo of each mail sent by EnviarCorreoRecordatorio.
    ''' </summary>
    Dim tipoCorreo As String
    ''' <summary>
    ''' Account identifier sent to the remote service. It holds "-" until CargarDatos finds a row,
    ''' and becomes empty when that column is null.
    ''' </summary>
    Dim Ident_correo As String = "-"
    ''' <summary>
    ''' Recipient lists for the three reminder kinds. Each is filled only by its matching
    ''' cargarCLientes method and then walked to send one mail per entry.
    ''' </summary>
    Dim nlistapersonas As New List(Of Persona)
    Dim nlistapersonascitas As New List(Of Persona)
    Dim nlistapersonasbonos As New List(Of Persona)
    ''' <summary>
    ''' Date pattern in which the quoted " de " literal sits between day and month; the first
    ''' constructor may switch the day part to two digits.
    ''' </summary>
    Dim formatoFechaMensaje As String = "dddd d "" de ""MMMM"
    ''' <summary>
    ''' Sender object for the reminder currently being sent; each call to enviarcorreorecordatorio
    ''' replaces it.
    ''' </summary>
    Dim CorreoRE As EnviarCorreo

    ''' <summary>
    ''' Worker thread for the current reminder send; enviarcorreorecordatorio waits for it to end
    ''' before returning.
    ''' </summary>
    Friend WithEvents mThreadCarga As Thread

    ''' <summary>
    ''' Shared by all instances, so across the whole process only one of the two SMTP send routines
    ''' runs at a time.
    ''' </summary>
    Private Shared LockObject As New Object

    ''' <summary>
    ''' Stores the connection and picks the day format. The connection string is lower-cased first,
    ''' so the check ignores case. When it names either of two particular data sources the pattern
    ''' uses "dd", so a 5th shows as "05" instead of "5".
    ''' </summary>
    Public Sub New(bd As ConexionBD)
        Me.bd = bd
        If LCase(bd._conexion.ConnectionString).Contains("data source=equipo-dev\dev1") Or LCase(bd._conexion.ConnectionString).Contains("data source=dev2") Then
            formatoFechaMensaje = "dddd dd "" de ""MMMM"
        End If
    End Sub

    ''' <summary>
    ''' Chains to the first constructor so the date-format rule still applies. It then stores the
    ''' SMTP account, server, subject, body, Bcc destination and attachment paths used by the two
    ''' generic send routines; the reminder methods don't read these.
    ''' </summary>
    Public Sub New(bd As ConexionBD, nomRemitente As String, usuario As String, password As String, servidor As String, asunto As String, mensaje As String, destinatarios As String, listaAdjuntos As List(Of String))
        Me.New(bd)
        nombreCorreo = nomRemitente
        email_emisor = usuario
        contraseña = password
        smtp = servidor
        Me.asunto = asunto
        Me.mensaje = mensaje
        email_admin = destinatarios
        archivosAdjuntos = listaAdjuntos
    End Sub

    ''' <summary>
    ''' Daily entry point. Mail goes out only when the active 'msgrecordatorios' row has fecha1
    ''' equal to today's short date text, and fecha1 is then moved to tomorrow either way. So after
    ''' a day with no run at all, the next run sends nothing and only re-arms for the following day.
    ''' </summary>
    Public Sub enviarRecordatorios()
        Dim enviar_HOY As Boolean = False
        Dim sqlstring As String = "SELECT * FROM registro_ejecuciones WHERE activo = 1 AND proceso = 'msgrecordatorios' and fecha1 = '"
        Dim Lectura As DataTableReader
        Dim consulta As String
        Dim update As String
        ' The date is embedded as culture-formatted short date text, so the stored fecha1 must use
        ' the same format for the match to succeed.
        consulta = sqlstring & Date.Now.ToShortDateString & "';"

        Lectura = bd.ConsultaBD_DataTableReader(consulta)
        If Lectura.Read Then
            'Hay registro
            enviar_HOY = True
        End If
        Lectura.Close()

        ' Because fecha1 moves forward before any sending, a second run on the same day finds no
        ' matching row and sends nothing.
        Dim actualizacion As String = "UPDATE registro_ejecuciones SET Fecha1 = '"
        update = actualizacion & Date.Now.AddDays(1) & "' WHERE proceso = 'msgrecordatorios' and activo = 1;"
        bd.Update_BD_Local("registro_ejecuciones", update, "", False,
                           "Update_BD_Local", False, "", "", "", 0)


        ' cargarcontacto must run first, since the three message builders read the nombreRemitente
        ' and firma it loads.
        If enviar_HOY Then
            cargarcontacto()
            EnviarRecordatorioCumple()
            EnviarRecordatorioCitas()
            EnviarRecordatorioBonos()
        End If


    End Sub

    ''' <summary>
    ''' Reads only the first 'msgrecordatorioscumple' row. Its activo flag, compared as the text
    ''' "True", enables the send. Its cada column gives the day offset, 0 when null, which means
    ''' birthdays falling today. With no row, nothing is sent.
    ''' </summary>
    Public Sub EnviarRecordatorioCumple()
        Dim activo As Boolean = False
        Dim cuando As Integer = 0
        Dim Lectura As DataTableReader
        Dim Query As String

        Query = "SELECT * FROM registro_ejecuciones WHERE proceso = 'msgrecordatorioscumple'"
        Lectura = bd.ConsultaBD_DataTableReader(Query)

        If Lectura.Read Then

            If Lectura.Item("activo") = "True" Then
                activo = True
            End If

            cuando = IIf(IsDBNull(Lectura("cada")), 0, Lectura("cada"))

        End If


        Lectura.Close()

        If activo Then

            cargarCLientesCumple(cuando)

        End If

    End Sub

    ''' <summary>
    ''' Matches birth month and day against today plus cuando, ignoring the year: on the 30th of a
    ''' 30-day month, cuando = 1 targets day 1 of the next month. Disabled clients and one fixed
    ''' client code are excluded, and clients whose address fails comprobarcorreo are skipped.
    ''' </summary>
    Public Sub cargarCLientesCumple(cuando As Integer)
        Dim dias As Integer
        Dim mes As Integer
        dias = Date.Now.AddDays(cuando).Day
        mes = Date.Now.AddDays(cuando).Month
        Dim consulta As String = "SELECT Belvetix_Clientes.nombre_cliente, Belvetix_Clientes.apellidos_cliente, Belvetix_Clientes.codigo_cliente, Belvetix_Clientes.email_cliente, Belvetix_Clientes.fecha_nacimiento FROM Belvetix_Clientes WHERE disabled ='False' and MONTH(Belvetix_Clientes.fecha_nacimiento)= " & mes & " AND DAY(Belvetix_Clientes.fecha_nacimiento) = " & dias & " AND Belvetix_Clientes.codigo_cliente <> 277;"
        Dim Dato As DataTableReader = bd.ConsultaBD_DataTableReader(consulta)

        Dim nombreCliente As String
        Dim apellidosCliente As String
        Dim email As String
        While Dato.Read

            ' Null name parts become empty strings, so a missing surname leaves a trailing space
            ' in the full name.
            nombreCliente = IIf(IsDBNull(Dato("nombre_cliente")), "", Dato("nombre_cliente"))
            apellidosCliente = IIf(IsDBNull(Dato("apellidos_cliente")), "", Dato("apellidos_cliente"))
            email = IIf(IsDBNull(Dato("email_cliente")), "", Dato("email_cliente"))
            If comprobarcorreo(email) Then
                nlistapersonas.Add(New Persona(nombreCliente & " " & apellidosCliente, email, ""))
            End If


        End While

        Dato.Close()
        Dim personaenvio As String

        If nlistapersonas.Count > 0 Then

            ' Each entry gets its own mail with a fixed subject. Mails go out one after another
            ' because enviarcorreorecordatorio blocks until each finishes.
            For Each item In nlistapersonas

                personaenvio = MensajeCumple(item.nombre)
                Call enviarcorreorecordatorio(item.email, "Centro Podológico Ejemplo", personaenvio)

            Next


        End If

    End Sub

    ''' <summary>
    ''' Builds the birthday HTML body: the sender name in bold as the first paragraph, then the
    ''' greeting with nomCli inserted as received, then firma at the end.
    ''' </summary>
    Public Function MensajeCumple(nomCli As String) As String
        Dim mensajetx As String
        mensajetx = "<p><b>" & nombreRemitente & "</b></p><p>Hola, " & nomCli & ". Ha llegado su día, ¡Felicidades! <br><br>Hoy es un día especial y merece la pena celebrarlo por todo lo alto y si, además, nos da la posibilidad de hacer un regalo, mejor que mejor.<br><br> Por eso desde la clínica queremos regalarle un cambio de imagen, probar uno de nuestros tratamientos y sobre todo, queremos que lo celebre con nosotros. Le esperamos para reservarle una cita.<br><br>" & firma & "</p>"
        Return mensajetx
    End Function

    ''' <summary>
    ''' Same pattern as the birthday check but for the 'msgrecordatorioscitas' row, where a null
    ''' cada defaults to 1, meaning appointments tomorrow.
    ''' </summary>
    Public Sub EnviarRecordatorioCitas()
        Dim activo As Boolean = False
        Dim cuando As Integer = 0
        Dim Lectura As DataTableReader
        Dim Query As String

        Query = "SELECT * FROM registro_ejecuciones WHERE proceso = 'msgrecordatorioscitas'"
        Lectura = bd.ConsultaBD_DataTableReader(Query)
        If Lectura.Read Then

            If Lectura.Item("activo") = "True" Then
                activo = True
            End If

            cuando = IIf(IsDBNull(Lectura("cada")), 1, Lectura("cada"))

        End If

        Lectura.Close()

        If activo Then

            cargarCLientesCitas(cuando)

        End If

    End Sub

    ''' <summary>
    ''' Finds appointments on today plus cuando that are not marked as carried out and have no
    ''' attendance date. Both sides are compared as dd/mm/yyyy text (SQL Server style 103 against
    ''' Format "dd/MM/yyyy"), so the time of day is ignored: with cuando = 3 on the 10th, any
    ''' appointment on the 13th matches.
    ''' </summary>
    Public Sub cargarCLientesCitas(cuando As Integer)
        Dim activo As Boolean = True
        ' DISTINCT covers client, hour and date together. A client with two appointments at
        ' different hours that day appears twice and receives two mails.
        Dim consulta As String = "SELECT DISTINCT Belvetix_Clientes.codigo_cliente, Belvetix_Clientes_Citas.hora, Belvetix_Clientes_Citas.fecha FROM Belvetix_Clientes INNER JOIN Belvetix_Clientes_Citas ON Belvetix_Clientes.codigo_cliente = Belvetix_Clientes_Citas.codigo_cliente WHERE convert(varchar, Belvetix_Clientes_Citas.fecha, 103) = '" & Format(Date.Now.AddDays(cuando), "dd/MM/yyyy") & "' and (Belvetix_Clientes_Citas.procedida_si_no = 'False') and (Belvetix_Clientes_Citas.fecha_asistencia_cliente is null);"
        Dim Dato As DataTableReader = bd.ConsultaBD_DataTableReader(consulta)

        Dim nombreCliente As String
        Dim email As String
        Dim fechacita As String
        Dim horacita As String


        While Dato.Read
            ' Name and address come from two extra queries per row. An unknown client yields a
            ' single-space name and an empty address, and comprobarcorreo rejects the empty
            ' address.
            nombreCliente = obtenernombreCliente(Dato("codigo_cliente"))
            email = obtenercorreoCliente(Dato("codigo_cliente"))
            ' A null date falls back to the target day's short date and a null hour to "--:--", so
            ' the message still reads sensibly.
            fechacita = IIf(IsDBNull(Dato("fecha")), Date.Now.AddDays(cuando).ToShortDateString, Dato("fecha"))
            horacita = IIf(IsDBNull(Dato("hora")), "--:--", Dato("hora"))
            If comprobarcorreo(email) Then
                nlistapersonascitas.Add(New Persona(nombreCliente, email, fechacita, horacita))
            End If

        End While

        Dato.Close()

        Dim personaenvio As String

        If activo Then
            If nlistapersonascitas.Count > 0 Then

                For Each item In nlistapersonascitas

                    ' Each mail has a fixed subject and includes the appointment date and hour
                    ' taken from the Persona entry.
                    personaenvio = MensajeCitas(item.nombre, item.fecha, item.hora)
                    Call enviarcorreorecordatorio(item.email, "Nos vemos en unos días", personaenvio)

                Next

            End If
        End If


    End Sub

    ''' <summary>
    ''' Builds the appointment body. fecha and hora are inserted as the strings stored in Persona,
    ''' so their format is whatever the reader conversion produced.
    ''' </summary>
    Public Function MensajeCitas(nomcli As String, fecha As String, hora As String) As String
        Dim mensajetx As String = ""

        mensajetx = "<p>" & nombreRemitente & "</p><p>Solo quería recordarle que, en unos días, el " & fecha & " a las " & hora & ", le atenderemos en la clínica y ya estoy deseando. Con el afán de atender mejor a todos nuestros clientes y conocerles, nos encantaría que pudiera contestarnos a esta pequeña encuesta que me ayudará a mejorar mis tratamientos y los servicios de la clinica.<br><br>" & firma & "</p>"

        Return mensajetx
    End Function


    ''' <summary>
    ''' Reads the 'msgrecordatoriosbonos' row like the other checks; a null cada defaults to 30 days
    ''' ahead.
    ''' </summary>
    Public Sub EnviarRecordatorioBonos()
        Dim activo As Boolean = False
        Dim cuando As Integer = 0
        Dim Lectura As DataTableReader
        Dim Query As String

        Query = "SELECT * FROM registro_ejecuciones WHERE proceso = 'msgrecordatoriosbonos'"
        Lectura = bd.ConsultaBD_DataTableReader(Query)
        If Lectura.Read Then

            If Lectura.Item("activo") = "True" Then
                activo = True
            End If

            cuando = IIf(IsDBNull(Lectura("cada")), 30, Lectura("cada"))

        End If

        Lectura.Close()

        If activo Then

            cargarCLientesBonos(cuando)

        End If

    End Sub

    ''' <summary>
    ''' Selects vouchers whose expiry date, compared day-only through style 103 text, equals today
    ''' plus cuando. With the default 30 on the 1st of a 31-day month, vouchers expiring on the 31st
    ''' match. DISTINCT on client and expiry date means one client with two vouchers expiring the
    ''' same day gets one mail.
    ''' </summary>
    Public Sub cargarCLientesBonos(cuando As Integer)
        Dim activo As Boolean = True
        Dim consulta As String = "SELECT DISTINCT Belvetix_Clientes.codigo_cliente, Belvetix_Bono.fecha_caducidad_bono FROM Belvetix_Clientes INNER JOIN Belvetix_Bono ON Belvetix_Clientes.codigo_cliente = Belvetix_Bono.codigo_cliente WHERE convert(varchar, Belvetix_Bono.fecha_caducidad_bono, 103) = '" & Format(Date.Now.AddDays(cuando), "dd/MM/yyyy") & "';"
        Dim Datos As DataTableReader = bd.ConsultaBD_DataTableReader(consulta)
        Dim nombreCliente As String
        Dim email As String
        Dim fechabono As String

        While Datos.Read
            ' Same lookups as in cargarCLientesCitas; a client without a valid address is dropped
            ' at the check below.
            nombreCliente = obtenernombreCliente(Datos("codigo_cliente"))
            email = obtenercorreoCliente(Datos("codigo_cliente"))
            ' A null expiry falls back to the target day's short date.
            fechabono = IIf(IsDBNull(Datos("fecha_caducidad_bono")), Date.Now.AddDays(cuando).ToShortDateString, Datos("fecha_caducidad_bono"))
            If comprobarcorreo(email) Then
                nlistapersonasbonos.Add(New Persona(nombreCliente, email, fechabono))
            End If

        End While
        Datos.Close()

        Dim personaenvio As String

        If activo Then
            If nlistapersonasbonos.Count > 0 Then

                For Each item In nlistapersonasbonos

                    ' Each mail has a fixed subject and carries the voucher expiry text inside the
                    ' body.
                    personaenvio = MensajeBonos(item.nombre, item.fecha)
                    Call enviarcorreorecordatorio(item.email, "Ha caducado su bono...", personaenvio)

                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the voucher body, inserting fecha as received between the sender name and firma.
    ''' </summary>
    Public Function MensajeBonos(nomcli As String, fecha As String) As String
        Dim mensajetx As String
        mensajetx = "<p>" & nombreRemitente & "</p><p>Me he enterado que su bono caducó en " & fecha & ". Ojalá haya tomado un merecido descanso durante este tiempo y pueda retomar sus Tratamientos con toda la energía posible. Si ha sido así no dude en comunicarse con nosotros para sacar una cita y continuar con su tratamiento estaré más que encantado de saber de usted.<br><br>" & firma & "</p>"
        Return mensajetx
    End Function


    ''' <summary>
    ''' Returns the client's address, or an empty string when no row exists or the column is null.
    ''' Callers rely on comprobarcorreo rejecting that empty string.
    ''' </summary>
    Public Function obtenercorreoCliente(codigo As Long) As String
        Dim email As String = ""
        Dim Dato As DataTableReader = bd.ConsultaBD_DataTableReader("select email_cliente from Belvetix_Clientes where codigo_cliente= " & codigo)
        If Dato.Read Then
            email = IIf(IsDBNull(Dato("email_cliente")), "", Dato("email_cliente"))
        End If
        Dato.Close()
        Return email
    End Function

    ''' <summary>
    ''' Returns the name and surnames joined by a space, or a single space when the code isn't
    ''' found.
    ''' </summary>
    Public Function obtenernombreCliente(codigo As Long) As String
        Dim nombreCliente As String = " "
        Dim Lectura As DataTableReader = bd.ConsultaBD_DataTableReader("select nombre_cliente,apellidos_cliente from Belvetix_Clientes where codigo_cliente= " & codigo)
        If Lectura.Read Then
            nombreCliente = Lectura("nombre_cliente") & " " & Lectura("apellidos_cliente")
        End If
        Lectura.Close()
        Return nombreCliente
    End Function

    Private Function comprobarcorreo(vemail As String) As Boolean
        Dim correcto As Boolean = False
        If vemail.Length > 6 Then
            If vemail.Contains("@") Then
                Dim prefijo As String = Split(vemail, "@")(0)
                Dim dominio As String = Split(vemail, "@")(1)
                If prefijo.Length > 0 And dominio.Length > 0 Then
                    If dominio.Contains(".") Then
                        If Split(dominio, ".")(0).Length > 0 And Split(dominio, ".")(1).Length > 0 Then
                            correcto = True
                        End If
                    End If
                End If
            End If
        End If
        Return correcto
    End Function

    ''' <summary>
    ''' Loads the remote-service identifier from the first row of the marketing mail table; with no
    ''' row, Ident_correo keeps its current value.
    ''' </summary>
    Public Sub CargarDatos()

        Dim Lectura As DataTableReader
        Dim SqlString As String = "SELECT * FROM Belvetix_correos_mkt "
        Lectura = bd.ConsultaBD_DataTableReader(SqlString)

        If Lectura.Read Then
            Ident_correo = IIf(IsDBNull(Lectura("identificador_correos")), "", Lectura("identificador_correos"))
        End If

        Lectura.Close()

    End Sub

    ''' <summary>
    ''' Runs one send on a worker thread through the EnviarCorreo object's EnviarRecordatorio, after
    ''' a one-second pause. It then polls until the thread ends, calling Application.DoEvents so the
    ''' window keeps processing messages. Reminders therefore go out strictly one at a time, at
    ''' least a second apart.
    ''' </summary>
    Private Sub enviarcorreorecordatorio(email As String, asunto As String, mensaje As String)
        CorreoRE = New EnviarCorreo(bd, nombreRemitente, asunto, mensaje, email, Nothing, imagen, asunto)
        mThreadCarga = New Thread(AddressOf CorreoRE.EnviarRecordatorio)
        Thread.Sleep(1000)
        mThreadCarga.Start()
        Dim estaba As Boolean = True
        Do
            estaba = mThreadCarga.IsAlive
            Application.DoEvents()
        Loop While estaba


    End Sub


    ''' <summary>
    ''' Envia un correo al destinatarios con el mensaje y los adjuntos indicados.
    ''' </summary>
    Public Function EnviarCorreoRecordatorio() As Integer
        ' The shared lock is held for the whole routine, including the network calls and the
        ' warning box, so sends are serialised across instances. The Boolean result converts to
        ' the Integer return type, so success returns -1 and failure 0.
        SyncLock LockObject
            Dim enviocorreo As Boolean = True
            Try
                Call CargarDatos()

                ' A new WCF channel over BasicHttpBinding is built on every call and closed at the
                ' end of the normal path.
                Dim httpBinding As New System.ServiceModel.BasicHttpBinding()
                Dim webService As New System.ServiceModel.EndpointAddress("http://servicios.example/ServicioCorreos/Service1.svc")
                Dim factory As New System.ServiceModel.ChannelFactory(Of ServicioCorreosWCF.IService1)(httpBinding, webService)
                Dim channel As ServicioCorreosWCF.IService1 = factory.CreateChannel
                ' When the service reports active, its credit count overwrites the local correos
                ' column. Otherwise correolibre keeps whatever the last call left, starting from
                ' 0.
                If channel.EstaActivo Then
                    '-1 significa que da error. Funciona la conexión pero no hay correos diponibles
                    correolibre = channel.CorreosDisponibles(Ident_correo)
                    Dim update As String
                    update = "UPDATE Belvetix_correos_mkt SET correos = " & correolibre & ";"
                    bd.Update_BD_Local("Belvetix_correos_mkt", update, "", False,
                         "", False, "", "", "", 0)
                End If

                Dim objeto As New MailMessage
                Dim Correo As New SmtpClient
                ' Mail goes out only when at least one credit is available. Any other value,
                ' including the service's -1, takes the warning branch.
                estatus_correo = 0
                'Comprobamos que todo lo necesario está listo para enviarse
                If correolibre > 0 Then

                    Try
                        Correo.Credentials = New Net.NetworkCredential(email_emisor, contraseña)
                        Correo.Host = smtp
                        Correo.Port = 25
                        Correo.EnableSsl = True

                        ' This setting applies to the whole process, so it also affects later
                        ' connections in the process that use the default protocol.
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 ' Esta opción da soporte para TLS 1.2 que por defecto sólo pone SSL3 y TLS 1 y office365 requiere TLS 1.2

                        ' The constructor's destinatarios string is the only recipient and goes in
                        ' Bcc, so the To header stays empty and recipients don't see each other's
                        ' addresses.
                        objeto.Bcc.Add(email_admin)

                        objeto.From = New System.Net.Mail.MailAddress(email_emisor, nombreCorreo, System.Text.Encoding.UTF8)
                        objeto.Subject = asunto
                        objeto.SubjectEncoding = System.Text.Encoding.UTF8
                        objeto.Body = mensaje
                        objeto.BodyEncoding = System.Text.Encoding.UTF8
                        objeto.Priority = System.Net.Mail.MailPriority.Normal
                        objeto.IsBodyHtml = True

                        ' Each path is opened as a file attachment. A missing or unreadable file
                        ' throws, and the inner Catch turns that into a failed send.
                        If IsNothing(archivosAdjuntos) = False Then
                            For Each archivo As String In archivosAdjuntos
                                objeto.Attachments.Add(New Attachment(archivo))
                            Next
                        End If

                        ' Embeds an image only when the path is longer than 7 characters and the
                        ' body contains the placeholder. A fresh 32-hex-digit Content-ID replaces
                        ' the placeholder, and the rewritten HTML goes into an alternate view that
                        ' carries the JPEG as a linked resource. The mensaje field itself is
                        ' rewritten, so a later call on the same instance no longer finds the
                        ' placeholder.
                        If imagen.Length > 7 Then
                            If mensaje.Contains("cid:myimageid") Then
                                Dim LinkedImage_ID As String = System.Guid.NewGuid.ToString().Replace("-", "")
                                mensaje = mensaje.Replace("cid:myimageid", String.Concat("cid:", LinkedImage_ID))
                                Dim MyView As AlternateView
                                MyView = AlternateView.CreateAlternateViewFromString(mensaje, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
                                Dim LinkedimageFile As LinkedResource
                                LinkedimageFile = New LinkedResource(imagen, System.Net.Mime.MediaTypeNames.Image.Jpeg)
                                LinkedimageFile.ContentId = LinkedImage_ID
                                LinkedimageFile.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                                MyView.LinkedResources.Add(LinkedimageFile)
                                objeto.AlternateViews.Add(MyView)
                            End If
                        End If

                        ' Send uses the credentials, host, port and SSL flag set above; any
                        ' failure goes to the inner Catch.
                        Correo.Send(objeto)

                        ' Runs only after a successful send. One credit is reported to the
                        ' service, the local correos counter drops by one (the WHERE keeps it from
                        ' going below zero), correosmkt rises by one, and the mail is logged.
                        channel.ActualizarCreditos(Ident_correo, True)
                        Dim update As String
                        update = "UPDATE Belvetix_correos_mkt SET correos = correos-1, "
                        update &= "correosmkt = correosmkt+1 WHERE correos > 0;"
                        bd.Update_BD_Local("Belvetix_correos_mkt", update, "", False,
                             "", False, "", "", "", 0)

                        Call GuardarRegistroCorreos(nombreCorreo, email_admin, asunto, mensaje, estatus_correo, tipoCorreo, -1)

                    Catch ex As Exception
                        enviocorreo = False
                        estatus_correo = 0
                    End Try

                Else
                    enviocorreo = False
                    estatus_correo = 0
                    ' Shows a modal warning box, and the shared lock stays held until the user
                    ' closes it.
                    Call MsgBox("No hay correos disponibles o no se pudo comprobar la conexión.", vbExclamation + vbOKOnly + vbApplicationModal + vbMsgBoxRight, "Aviso")
                End If
                objeto.Attachments.Dispose() ' Mono's MailMessage.Dispose leaves these open
                objeto.Dispose()
                Correo.Dispose()

                CType(channel, System.ServiceModel.IClientChannel).Close()
                factory.Close()

            Catch e As Exception
                ' A failure in the service call or a database update ends here and reports failure
                ' without any message.
                enviocorreo = False
            End Try

            Return enviocorreo
        End SyncLock

    End Function


    ''' <summary>
    ''' Envia un correo al destinatarios con el mensaje y los adjuntos indicados.
    ''' </summary>
    Public Function EnviarSendGridPromo() As Integer
        ' Same steps as EnviarCorreoRecordatorio under the same lock and with the same -1 / 0
        ' return. After a successful send, though, it reports no credit to the service, doesn't
        ' decrement the local counter and writes no log entry.
        SyncLock LockObject
            Dim enviocorreo As Boolean = True
            Try
                Call CargarDatos()

                Dim httpBinding As New System.ServiceModel.BasicHttpBinding()
                Dim webService As New System.ServiceModel.EndpointAddress("http://servicios.example/ServicioCorreos/Service1.svc")
                Dim factory As New System.ServiceModel.ChannelFactory(Of ServicioCorreosWCF.IService1)(httpBinding, webService)
                Dim channel As ServicioCorreosWCF.IService1 = factory.CreateChannel
                ' Same credit refresh as the other routine, so both share correolibre and the
                ' local correos column.
                If channel.EstaActivo Then
                    '-1 significa que da error. Funciona la conexión pero no hay correos diponibles
                    correolibre = channel.CorreosDisponibles(Ident_correo)
                    Dim update As String
                    update = "UPDATE Belvetix_correos_mkt SET correos = " & correolibre & ";"
                    bd.Update_BD_Local("Belvetix_correos_mkt", update, "", False,
                         "", False, "", "", "", 0)
                End If

                Dim objeto As New MailMessage
                Dim Correo As New SmtpClient
                estatus_correo = 0
                'Comprobamos que todo lo necesario está listo para enviarse
                If correolibre > 0 Then

                    Try
                        Correo.Credentials = New Net.NetworkCredential(email_emisor, contraseña)
                        Correo.Host = smtp
                        Correo.Port = 25
                        Correo.EnableSsl = True

                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 ' Esta opción da soporte para TLS 1.2 que por defecto sólo pone SSL3 y TLS 1 y office365 requiere TLS 1.2

                        objeto.Bcc.Add(email_admin)

                        objeto.From = New System.Net.Mail.MailAddress(email_emisor, nombreCorreo, System.Text.Encoding.UTF8)
                        objeto.Subject = asunto
                        objeto.SubjectEncoding = System.Text.Encoding.UTF8
                        objeto.Body = mensaje
                        objeto.BodyEncoding = System.Text.Encoding.UTF8
                        objeto.Priority = System.Net.Mail.MailPriority.Normal
                        objeto.IsBodyHtml = True

                        If IsNothing(archivosAdjuntos) = False Then
                            For Each archivo As String In archivosAdjuntos
                                objeto.Attachments.Add(New Attachment(archivo))
                            Next
                        End If

                        ' Same inline-image substitution as in EnviarCorreoRecordatorio, and it
                        ' also rewrites the mensaje field.
                        If imagen.Length > 7 Then
                            If mensaje.Contains("cid:myimageid") Then
                                Dim LinkedImage_ID As String = System.Guid.NewGuid.ToString().Replace("-", "")
                                mensaje = mensaje.Replace("cid:myimageid", String.Concat("cid:", LinkedImage_ID))
                                Dim MyView As AlternateView
                                MyView = AlternateView.CreateAlternateViewFromString(mensaje, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
                                Dim LinkedimageFile As LinkedResource
                                LinkedimageFile = New LinkedResource(imagen, System.Net.Mime.MediaTypeNames.Image.Jpeg)
                                LinkedimageFile.ContentId = LinkedImage_ID
                                LinkedimageFile.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                                MyView.LinkedResources.Add(LinkedimageFile)
                                objeto.AlternateViews.Add(MyView)
                            End If
                        End If

                        ' No credit, counter or log update follows this send.
                        Correo.Send(objeto)

                    Catch ex As Exception
                        enviocorreo = False
                        estatus_correo = 0
                    End Try

                Else
                    enviocorreo = False
                    estatus_correo = 0
                    Call MsgBox("No hay correos disponibles o no se pudo comprobar la conexión.", vbExclamation + vbOKOnly + vbApplicationModal + vbMsgBoxRight, "Aviso")
                End If
                objeto.Attachments.Dispose() ' Mono's MailMessage.Dispose leaves these open
                objeto.Dispose()
                Correo.Dispose()

                CType(channel, System.ServiceModel.IClientChannel).Close()
                factory.Close()

            Catch e As Exception
                enviocorreo = False
            End Try

            Return enviocorreo
        End SyncLock

    End Function


    ''' <summary>
    ''' Writes one row to the mail log. The row holds a new code from autoincremento, the escaped
    ''' sender, recipient, subject and tipo, the tag-stripped body, the current short date and time,
    ''' the status, and the client code (-1 when none).
    ''' </summary>
    Public Sub GuardarRegistroCorreos(remitente As String, destinatario As String, asunto As String, mensaje As String, estado As Integer, Optional tipo As String = "Puntual", Optional cliente As Long = -1)
        Dim valorId As Integer
        valorId = autoincremento()
        Dim SqlString As String = ""
        ' Tags are stripped and single quotes turned into double quotes so the body fits inside a
        ' quoted SQL literal; "<p>l'x</p>" is stored as l"x.
        Dim texto_html As String = LimpiarHtml(mensaje)
        texto_html = texto_html.Replace("'", Chr(34))

        ' Bodies over 5000 characters are cut to 4999: a 6000-character text keeps 4999, while one
        ' of exactly 5000 is stored whole.
        If texto_html.Length > 5000 Then
            texto_html = texto_html.Substring(0, 4999)
        End If

        ' Values are built as a comma-separated list of quoted literals, which Insert_BD_Local
        ' receives along with the table name.
        SqlString = "'" & valorId & "',"
        SqlString = SqlString & "'" & TextoLiteralSql(remitente) & "',"
        SqlString = SqlString & "'" & TextoLiteralSql(destinatario) & "',"
        SqlString = SqlString & "'" & TextoLiteralSql(asunto) & "',"
        SqlString = SqlString & "'" & texto_html & "',"
        ' Date and time use the current culture's short formats.
        SqlString = SqlString & "'" & Date.Now.ToShortDateString & "',"
        SqlString = SqlString & "'" & Date.Now.ToShortTimeString & "',"
        SqlString = SqlString & "'" & estado & "',"
        SqlString = SqlString & "'" & cliente & "',"
        SqlString = SqlString & "'" & TextoLiteralSql(tipo) & "',"

        bd.Insert_BD_Local("Belvetix_Registro_correos", SqlString, "", False, "")

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a SQL string literal, so l'x becomes
    ''' l''x; Nothing becomes an empty string.
    ''' </summary>
    Private Function TextoLiteralSql(valor As String) As String
        If valor Is Nothing Then Return ""
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Removes every run from &lt; to the next &gt;, keeping text and entities: "&lt;p&gt;Hola
    ''' &lt;b&gt;x&lt;/b&gt;&lt;/p&gt;" becomes "Hola x". A null input makes Regex.Replace throw,
    ''' which is caught and returned as an empty string.
    ''' </summary>
    Public Function LimpiarHtml(ByVal html As String) As String
        Try
            Return System.Text.RegularExpressions.Regex.Replace(html, "<[^>]+>", "")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns MAX(Codigo) + 1 from the log table: a maximum of 41 gives 42. It returns 1 when the
    ''' table is empty (MAX is NULL) or the computed value is 0.
    ''' </summary>
    Private Function autoincremento() As Integer
        Dim Id As Integer = 0
        Dim SqlString As String = "select Max(Codigo) as Codigo from Belvetix_Registro_correos"
        Dim Lectura As DataTableReader = bd.ConsultaBD_DataTableReader(SqlString)
        If Lectura.Read Then
            If IsDBNull(Lectura("Codigo")) = False Then
                Id = IIf(IsDBNull(Lectura("Codigo")), 0, Integer.Parse(Lectura("Codigo").ToString) + 1)
            End If
        Else
            Id = 0
        End If
        If Id = 0 Then Id = 1

        Lectura.Close()
        Return Id
    End Function

    ''' <summary>
    ''' Copies the first active contact row into the sender fields, reading nulls as empty strings.
    ''' TOP 1 has no ORDER BY, so with several active contacts the database decides which one is
    ''' used. With no active contact, every field keeps its empty default.
    ''' </summary>
    Private Sub cargarcontacto()
        Dim Lectura As DataTableReader = bd.ConsultaBD_DataTableReader("select TOP 1  * from Belvetix_Contactos where activo = 1")

        If Lectura.Read Then

            nombreRemitente = IIf(IsDBNull(Lectura("nombre_contacto")), "", Lectura("nombre_contacto"))
            emailcontacto = IIf(IsDBNull(Lectura("emailcontacto")), "", Lectura("emailcontacto"))
            proveedor = IIf(IsDBNull(Lectura("proveedor")), "", Lectura("proveedor"))
            emailproveedor = IIf(IsDBNull(Lectura("emailproveedor")), "", Lectura("emailproveedor"))
            telefono = IIf(IsDBNull(Lectura("telefono")), "", Lectura("telefono"))
            web = IIf(IsDBNull(Lectura("web")), "", Lectura("web"))
            firma = IIf(IsDBNull(Lectura("firma")), "", Lectura("firma"))
            direccion = IIf(IsDBNull(Lectura("direccion")), "", Lectura("direccion"))
            emailClinica = IIf(IsDBNull(Lectura("email_cliente")), "", Lectura("email_cliente"))

        End If

        Lectura.Close()
    End Sub

    ''' <summary>
    ''' Reads the locally cached credit count, the column the send routines refresh and decrement,
    ''' from the first row of the marketing mail table. It returns 0 when there is no row or the
    ''' value is null.
    ''' </summary>
    Public Function CorreosDisponibles() As Integer
        Dim disponibles As Integer = 0
        Dim Lectura As DataTableReader
        Dim SqlString As String = "SELECT * FROM Belvetix_correos_mkt "
        Lectura = bd.ConsultaBD_DataTableReader(SqlString)

        If Lectura.Read Then
            disponibles = IIf(IsDBNull(Lectura("correos")), 0, Lectura("correos"))
        End If

        Lectura.Close()
        Return disponibles
    End Function

    ''' <summary>
    ''' Returns the identifier from the first row. A null column yields "0", because the numeric
    ''' fallback is converted to text, unlike CargarDatos, which uses an empty string; no row yields
    ''' an empty string.
    ''' </summary>
    Public Function ObtenerIdentificadorCorreos() As String
        ObtenerIdentificadorCorreos = ""
        Dim Lectura As DataTableReader
        Dim SqlString As String = "SELECT * FROM Belvetix_correos_mkt "
        Lectura = bd.ConsultaBD_DataTableReader(SqlString)

        If Lectura.Read Then
            ObtenerIdentificadorCorreos = IIf(IsDBNull(Lectura("identificador_correos")), 0, Lectura("identificador_correos"))
        End If

        Lectura.Close()

    End Function

    ''' <summary>
    ''' Carries one recipient for the reminder loops: display name, address and, for appointments
    ''' and vouchers, the date and hour as text. Omitted values default to empty strings.
    ''' </summary>
    Public Class Persona
        Public Sub New(_nombre As String, _email As String, Optional _fecha As String = "", Optional _hora As String = "")
            email = _email
            nombre = _nombre
            fecha = _fecha
            hora = _hora
        End Sub
        Public Property email() As String
        Public Property nombre() As String
        Public Property hora() As String
        Public Property fecha() As String


    End Class

End Class
