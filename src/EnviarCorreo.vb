' Sends HTML e-mail over SMTP and records successful sends in a local history table, with most
' sends gated on a credit count from a remote WCF service. Each credit-checked send first calls
' CargarDatos to load the sender name and address from the parameters table. It then asks the
' service whether it is active and how many credits that sender name has, builds a MailMessage
' with every recipient in Bcc, and sends it. After a successful send it spends one credit and
' writes a row through GuardarRegistroCorreos. A shared lock serializes these sends across all
' instances, while EnviarAsistencia sends with no lock, credits or history, and the other
' functions read single values from local tables.
Imports System.Net.Mail
Imports System.ServiceModel
Imports ServicioCorreos.ServicioCorreosWCF

''' <summary>
''' One instance carries one message (sender name, subject, body, recipients, attachments, optional
''' inline image). The send methods also change its fields: the loaded sender data, the credit
''' count, the status and, when an image is embedded, the body text itself.
''' </summary>
Public Class EnviarCorreo

    Private bd As Utilidades.ConexionBD
    Private usuarioCorreo As String
    Private passwordCorreo As String
    Private host_server As String
    Private listaAdjuntos As List(Of String)
    Private direccionesPara As String
    Private Mensaje As String
    Private Asunto As String
    Private destinatarios As String
    Private Remitente As String
    Private remitentes As String = ""
    Public nomContacto As String = ""
    Public nomProveedor As String = ""
    ''' <summary>
    ''' These contact and provider fields are filled from the first row of Seg_signup by
    ''' CargarDatosSignup and otherwise stay empty strings.
    ''' </summary>
    Private nombreContacto As String = ""
    Private idProveedor As String = ""
    Private vendedorProveedor As String = ""
    Private mailContacto As String = ""
    Private nombreProveedor As String = ""
    Private telefonoSMS As String = ""
    Private idContacto As String = ""
    Private registro As String = ""
    ''' <summary>
    ''' Set to 0 before each credit-checked send and to 1 after a failure or when there are no
    ''' credits. History rows are written only on the success path, so they always carry 0.
    ''' </summary>
    Private estatus_correo As Integer
    ''' <summary>
    ''' Keeps its value between calls on the same instance. When the service reports inactive, the
    ''' count is not refreshed, so a new instance sees 0 and takes the no-credits branch.
    ''' </summary>
    Private _correosDisponibles As Integer = 0
    Private rutaImagen As String = ""
    Private nom_promocion As String
    ''' <summary>
    ''' Sender name passed to the credit service as the account key. It stays "-" until CargarDatos
    ''' finds a row in Cat_Parametros.
    ''' </summary>
    Private remitente_celula As String = "-"
    Private mailEmisor As String = ""
    ''' <summary>
    ''' Shared by every instance, so the three credit-checked send methods never run at the same
    ''' time anywhere in the process.
    ''' </summary>
    Private Shared bloqueo As Object = New Object
    Sub New(bd As Utilidades.ConexionBD, nomRemitente As String, asunto As String, mensaje As String, destinatarios As String, ByVal listaAdjuntos As List(Of String), Optional _rutaImagen As String = "", Optional _nom_promocion As String = "Puntual")
        Me.bd = bd
        ' SMTP account and host are fixed here for every send; only the message data comes from
        ' the caller.
        Me.usuarioCorreo = "correos@mensajeria.example"
        Me.passwordCorreo = "TU_PASSWORD_AQUI"
        Me.host_server = "mail.mensajeria.example"
        Me.direccionesPara = ""
        ' Nothing means no attachments.
        Me.listaAdjuntos = listaAdjuntos
        Me.Mensaje = mensaje
        Me.Asunto = asunto
        Me.destinatarios = destinatarios
        Me.Remitente = nomRemitente
        Me.rutaImagen = _rutaImagen
        Me.nom_promocion = _nom_promocion
    End Sub

    ''' <summary>
    ''' Copies nombreDefault and mailDefault from the first parameters row into the sender-name and
    ''' From-address fields, turning a database null into an empty string. With no row, both keep
    ''' their previous values.
    ''' </summary>
    Public Sub CargarDatos()
        Dim rs As DataTableReader
        Dim sql As String = "SELECT * FROM Cat_Parametros"
        rs = bd.ConsultaBD_DataTableReader(sql)
        If rs.Read Then
            Me.remitente_celula = IIf(IsDBNull(rs("nombreDefault")), "", rs("nombreDefault"))
            Me.mailEmisor = IIf(IsDBNull(rs("mailDefault")), "", rs("mailDefault"))
        End If
        rs.Close()
    End Sub

    ''' <summary>
    ''' Reads the image path from the connection passed in, not from the field, and returns it
    ''' without storing it. The send methods embed only the path given to the constructor.
    ''' </summary>
    Public Function ImagenEmail(bd As Utilidades.ConexionBD) As String
        Dim url As String = ""
        Dim rs As DataTableReader = bd.ConsultaBD_DataTableReader("select rutaImagen from Cat_Parametros")
        If rs.Read Then
            url = IIf(IsDBNull(rs("rutaImagen")), "", rs("rutaImagen"))
        End If
        rs.Close()
        Return url
    End Function

    ''' <summary>
    ''' Returns mailDefault from the first parameters row, or an empty string when there is no row
    ''' or the value is null.
    ''' </summary>
    Private Function ObtenerMailDefault(bd As Utilidades.ConexionBD) As String
        Dim mailDefault As String = ""
        Dim sql As String = "SELECT mailDefault FROM Cat_parametros"
        Dim rs As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        If rs.Read Then
            mailDefault = IIf(IsDBNull(rs("mailDefault")), "", rs("mailDefault"))
        End If
        rs.Close()
        Return mailDefault
    End Function

    ''' <summary>
    ''' Returns a Boolean widened to Integer: -1 when the mail was sent or when there were no
    ''' credits, 0 when loading the parameters, the credits service, building or sending failed.
    ''' </summary>
    Public Function EnviarSendGrid() As Integer
        ' The whole check-send-spend sequence runs under the shared lock, so two sends cannot both
        ' read the same credit count before either spends one.
        SyncLock bloqueo
            Dim resultado As Boolean = True
            Try
                ' Must run before the service call, because the credit lookup and the From address
                ' depend on the values it loads.
                CargarDatos()
                Dim binding As New BasicHttpBinding()
                Dim uri As New EndpointAddress("http://www.email.mensajeria.example/Service1.svc")
                Dim factory As New ChannelFactory(Of ServicioCorreosWCF.IService1)(binding, uri)
                Dim channel As ServicioCorreosWCF.IService1 = factory.CreateChannel
                ' If this call throws, for example because the service is unreachable, control
                ' jumps to the outer Catch and the method returns False without sending.
                If channel.EstaActivo() Then
                    _correosDisponibles = channel.CorreosDisponibles(remitente_celula)
                    Dim query As String = "Servicio de correos solicitó actualizar creditos,Quedan " & _correosDisponibles & " Creditos"
                    ' Writes the remaining credit count to the local log before any send is
                    ' attempted.
                    bd.Update_BD_Local("AdminInternet", query, "", False, "", False, "", "", "", 0)
                End If
                Dim email As New MailMessage
                Dim oClienteSMTP As New SmtpClient
                estatus_correo = 0
                If _correosDisponibles > 0 Then
                    Try
                        oClienteSMTP.Credentials = New System.Net.NetworkCredential(usuarioCorreo, passwordCorreo)
                        oClienteSMTP.Host = host_server
                        oClienteSMTP.Port = 587
                        oClienteSMTP.EnableSsl = True
                        ' This setting is process-wide, so it affects every later connection the
                        ' program opens, not just this client.
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls
                        ' Recipients are added as Bcc only, with no To address.
                        ' MailAddressCollection.Add accepts a comma-separated list, for example
                        ' "a@x, b@y" adds two addresses.
                        email.Bcc.Add(destinatarios)
                        ' If no default address was loaded, mailEmisor is empty, the MailAddress
                        ' constructor throws, and the inner Catch returns False.
                        email.From = New MailAddress(mailEmisor, Remitente, System.Text.Encoding.UTF8)
                        email.Subject = Asunto
                        email.SubjectEncoding = System.Text.Encoding.UTF8
                        email.Body = Mensaje
                        email.BodyEncoding = System.Text.Encoding.UTF8
                        email.Priority = System.Net.Mail.MailPriority.High
                        email.IsBodyHtml = True
                        ' A missing attachment file throws here and aborts the send before any
                        ' credit is spent.
                        If Not IsNothing(listaAdjuntos) Then
                            For Each archivo As String In listaAdjuntos
                                email.Attachments.Add(New Attachment(archivo))
                            Next
                        End If
                        If rutaImagen.Length > 0 Then
                            ' The image is embedded only when a path was given and the HTML refers
                            ' to the placeholder content id. Otherwise the body is sent as it is.
                            If Mensaje.Contains("cid:logo_programa") Then
                                Dim contentID As String = Guid.NewGuid.ToString.Replace("-", "") ' Creamos un Guid para la imagen
                                ' Each send gets a fresh 32-hex-digit id. Because the Mensaje
                                ' field is overwritten, a second send on the same instance no
                                ' longer finds the placeholder and skips the image, and the
                                ' history row stores the replaced id.
                                Mensaje = Mensaje.Replace("cid:logo_programa", "cid:" & contentID)
                                ' Body keeps the text from before the replacement. Clients that
                                ' render this HTML alternate view use the rewritten text and the
                                ' linked image.
                                Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString(Mensaje, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
                                Dim imageLink As LinkedResource
                                ' The resource is always labelled as a GIF, whatever file the path
                                ' points to.
                                imageLink = New LinkedResource(rutaImagen, System.Net.Mime.MediaTypeNames.Image.Gif)
                                imageLink.ContentId = contentID  ' Agregamos la Imagen
                                imageLink.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                                htmlView.LinkedResources.Add(imageLink)
                                email.AlternateViews.Add(htmlView)
                            End If
                        End If
                        oClienteSMTP.Send(email)
                        ' The credit is spent only after Send returns without throwing, so a
                        ' failed send costs nothing.
                        channel.ActualizarCreditos(remitente_celula, True)

                        Dim query As String = "El Servicio de correos envió un correo"
                        query &= " y actualizó los creditos"
                        bd.Update_BD_Local("AdminInternet", query, "", False, "", False, "", "", "", 0)
                        ' If writing the history row throws, the inner Catch returns False even
                        ' though the mail was already sent and the credit already spent.
                        GuardarRegistroCorreos(Remitente, destinatarios, Asunto, Mensaje, estatus_correo, nom_promocion)
                    Catch ex As Exception
                        resultado = False
                        estatus_correo = 1
                    End Try
                Else
                    ' Running out of credits is still reported as True, so callers cannot tell it
                    ' from a successful send by the return value.
                    resultado = True
                    estatus_correo = 1
                    ' The modal message box appears while the shared lock is held, so every other
                    ' credit-checked send waits until the user closes it.
                    MsgBox("No hay créditos disponibles para enviar el correo", MsgBoxStyle.Information, "Actualización de Creditos")
                End If
                ' Cleanup runs only when the outer Try completes. An exception from the service
                ' calls above skips it.
                email.Attachments.Dispose() ' Mono's MailMessage.Dispose leaves these open
                email.Dispose()
                oClienteSMTP.Dispose()
                CType(channel, IClientChannel).Close()
                factory.Close()
            Catch ex As Exception
                resultado = False
            End Try
            Return resultado
        End SyncLock

    End Function

    ''' <summary>
    ''' Same flow and return convention as EnviarSendGrid (True widened to -1, False to 0). When
    ''' there are no credits it shows no message box, so nothing waits on a user.
    ''' </summary>
    Public Function EnviarRecordatorio() As Integer
        SyncLock bloqueo
            Dim resultado As Boolean = True
            Try
                CargarDatos()
                Dim binding As New BasicHttpBinding()
                Dim uri As New EndpointAddress("http://www.email.mensajeria.example/Service1.svc")
                Dim factory As New ChannelFactory(Of ServicioCorreosWCF.IService1)(binding, uri)
                Dim channel As ServicioCorreosWCF.IService1 = factory.CreateChannel
                If channel.EstaActivo() Then
                    _correosDisponibles = channel.CorreosDisponibles(remitente_celula)
                    Dim query As String = "Servicio de correos solicitó actualizar creditos,Quedan " & _correosDisponibles & " Creditos"
                    bd.Update_BD_Local("AdminInternet", query, "", False, "", False, "", "", "", 0)
                End If
                Dim email As New MailMessage
                Dim oClienteSMTP As New SmtpClient
                estatus_correo = 0
                If _correosDisponibles > 0 Then
                    Try
                        oClienteSMTP.Credentials = New System.Net.NetworkCredential(usuarioCorreo, passwordCorreo)
                        oClienteSMTP.Host = host_server
                        oClienteSMTP.Port = 587
                        oClienteSMTP.EnableSsl = True
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls
                        email.Bcc.Add(destinatarios)
                        email.From = New MailAddress(mailEmisor, Remitente, System.Text.Encoding.UTF8)
                        email.Subject = Asunto
                        email.SubjectEncoding = System.Text.Encoding.UTF8
                        email.Body = Mensaje
                        email.BodyEncoding = System.Text.Encoding.UTF8
                        email.Priority = System.Net.Mail.MailPriority.High
                        email.IsBodyHtml = True
                        If Not IsNothing(listaAdjuntos) Then
                            For Each archivo As String In listaAdjuntos
                                email.Attachments.Add(New Attachment(archivo))
                            Next
                        End If
                        If rutaImagen.Length > 0 Then
                            If Mensaje.Contains("cid:logo_programa") Then
                                Dim contentID As String = Guid.NewGuid.ToString.Replace("-", "") ' Creamos un Guid para la imagen
                                Mensaje = Mensaje.Replace("cid:logo_programa", "cid:" & contentID)
                                Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString(Mensaje, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
                                Dim imageLink As LinkedResource
                                imageLink = New LinkedResource(rutaImagen, System.Net.Mime.MediaTypeNames.Image.Gif)
                                imageLink.ContentId = contentID  ' Agregamos la Imagen
                                imageLink.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                                htmlView.LinkedResources.Add(imageLink)
                                email.AlternateViews.Add(htmlView)
                            End If
                        End If
                        oClienteSMTP.Send(email)
                        channel.ActualizarCreditos(remitente_celula, True)

                        Dim query As String = "El Servicio de correos envió un correo"
                        query &= " y actualizó los creditos"
                        bd.Update_BD_Local("AdminInternet", query, "", False, "", False, "", "", "", 0)
                        GuardarRegistroCorreos(Remitente, destinatarios, Asunto, Mensaje, estatus_correo, nom_promocion)
                    Catch ex As Exception
                        resultado = False
                        estatus_correo = 1
                    End Try
                Else
                    resultado = True
                    estatus_correo = 1
                End If
                email.Attachments.Dispose() ' Mono's MailMessage.Dispose leaves these open
                email.Dispose()
                oClienteSMTP.Dispose()
                CType(channel, IClientChannel).Close()
                factory.Close()
            Catch ex As Exception
                resultado = False
            End Try
            Return resultado
        End SyncLock

    End Function

    ''' <summary>
    ''' Same check-and-send flow as EnviarSendGrid, but credits are spent in a different way and the
    ''' send itself is not logged.
    ''' </summary>
    Public Function EnviarSendGridPromo() As Integer
        SyncLock bloqueo
            Dim resultado As Boolean = True
            Try
                CargarDatos()

                Dim binding As New BasicHttpBinding()
                Dim uri As New EndpointAddress("http://www.email.mensajeria.example/Service1.svc")
                Dim factory As New ChannelFactory(Of ServicioCorreosWCF.IService1)(binding, uri)
                Dim channel As ServicioCorreosWCF.IService1 = factory.CreateChannel

                If channel.EstaActivo() Then
                    _correosDisponibles = channel.CorreosDisponibles(remitente_celula)

                    Dim query As String = "Servicio de correos solicitó actualizar creditos,Quedan " & _correosDisponibles & " Creditos"
                    bd.Update_BD_Local("AdminInternet", query, "", False, "", False, "", "", "", 0)
                End If
                Dim email As New MailMessage
                Dim oClienteSMTP As New SmtpClient
                estatus_correo = 0
                If _correosDisponibles > 0 Then
                    Try
                        oClienteSMTP.Credentials = New System.Net.NetworkCredential(usuarioCorreo, passwordCorreo)
                        oClienteSMTP.Host = host_server
                        oClienteSMTP.Port = 587
                        oClienteSMTP.EnableSsl = True
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls
                        email.Bcc.Add(destinatarios)
                        email.From = New MailAddress(mailEmisor, Remitente, System.Text.Encoding.UTF8)
                        email.Subject = Asunto
                        email.SubjectEncoding = System.Text.Encoding.UTF8
                        email.Body = Mensaje
                        email.BodyEncoding = System.Text.Encoding.UTF8
                        email.Priority = System.Net.Mail.MailPriority.High
                        email.IsBodyHtml = True
                        If Not IsNothing(listaAdjuntos) Then
                            For Each archivo As String In listaAdjuntos
                                email.Attachments.Add(New Attachment(archivo))
                            Next
                        End If
                        If rutaImagen.Length > 0 Then
                            If Mensaje.Contains("cid:logo_programa") Then
                                Dim contentID As String = Guid.NewGuid.ToString.Replace("-", "") ' Creamos un Guid para la imagen
                                Mensaje = Mensaje.Replace("cid:logo_programa", "cid:" & contentID)
                                Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString(Mensaje, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
                                Dim imageLink As LinkedResource
                                imageLink = New LinkedResource(rutaImagen, System.Net.Mime.MediaTypeNames.Image.Gif)
                                imageLink.ContentId = contentID  ' Agregamos la Imagen
                                imageLink.TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                                htmlView.LinkedResources.Add(imageLink)
                                email.AlternateViews.Add(htmlView)
                            End If
                        End If
                        oClienteSMTP.Send(email)
                        'Actualizamos creditos
                        bd.GrabacionBD("exec spActualizaCreditos 1")
                        GuardarRegistroCorreos(Remitente, destinatarios, Asunto, Mensaje, estatus_correo, nom_promocion)
                        'Excepciones
                    Catch ex As Exception
                        resultado = False
                        estatus_correo = 1
                    End Try
                Else
                    resultado = True
                    estatus_correo = 1
                    ' Like in EnviarSendGrid, this dialog blocks while the shared lock is held.
                    MsgBox("No hay más créditos disponibles", MsgBoxStyle.Information, "Actualización de Creditos")
                End If
                email.Attachments.Dispose() ' Mono's MailMessage.Dispose leaves these open
                email.Dispose()
                oClienteSMTP.Dispose()
                CType(channel, IClientChannel).Close()
                factory.Close()
            Catch ex As Exception
                resultado = False
            End Try

            Return resultado
        End SyncLock

    End Function

    ''' <summary>
    ''' Sends the message directly, with no lock, credit check, history row or result. It does not
    ''' call CargarDatos, so it uses whatever From address an earlier load on this instance left.
    ''' </summary>
    Public Sub EnviarAsistencia()

        Dim correo As New MailMessage
        Dim clienteSMTP As New SmtpClient

        Try
            ' With no address loaded, a fixed fallback sender is used so that MailAddress does not
            ' throw on an empty string.
            If mailEmisor.Length = 0 Then
                mailEmisor = "agenciadenoticia@agencia.example"
            End If
            clienteSMTP.Credentials = New System.Net.NetworkCredential(usuarioCorreo, passwordCorreo)
            clienteSMTP.Host = host_server
            clienteSMTP.Port = 587
            clienteSMTP.EnableSsl = True
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls
            correo.Bcc.Add(destinatarios)
            correo.From = New MailAddress(mailEmisor, Remitente, System.Text.Encoding.UTF8)
            correo.Subject = Asunto
            correo.SubjectEncoding = System.Text.Encoding.UTF8
            correo.Body = Mensaje
            correo.BodyEncoding = System.Text.Encoding.UTF8
            correo.Priority = System.Net.Mail.MailPriority.High
            correo.IsBodyHtml = True
            If Not IsNothing(listaAdjuntos) Then
                For Each archivo As String In listaAdjuntos
                    correo.Attachments.Add(New Attachment(archivo))
                Next
            End If
            ' Any failure, such as a missing attachment or an SMTP error, is swallowed, and the
            ' Finally block still releases the message and client.
            clienteSMTP.Send(correo)
        Catch ex As Exception
        Finally
            correo.Attachments.Dispose() ' Mono's MailMessage.Dispose leaves these open
            correo.Dispose()
            clienteSMTP.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one literal INSERT into Historial_correo with ten positional values: id, sender,
    ''' recipients, subject, plain-text body, date, time, status, client and type. Their order must
    ''' match the table's column order. The client defaults to -1 when not given.
    ''' </summary>
    Public Sub GuardarRegistroCorreos(remitente As String, destinatario As String, asunto As String, mensaje As String, estado As Integer, Optional tipo As String = "Puntual", Optional cliente As Long = -1)
        Dim id_historial As Integer = ObtenerIDHistorial()
        Dim sql As String
        Dim msg As String = LimpiarHtml(mensaje)
        'reemplazar comillas duplicadas del mensaje
        msg = msg.Replace("''", "´")
        ' Truncation happens before quote escaping, so the stored text can still exceed 1500
        ' characters. For example, 1500 characters containing 10 apostrophes become 1510
        ' characters in the literal.
        If msg.Length > 1500 Then
            msg = msg.Substring(0, 1500)
        End If
        sql = "insert into Historial_correo values (" & id_historial & ","
        ' Single quotes are doubled so the value stays inside its SQL string literal, for example
        ' "O'Neil" becomes 'O''Neil'.
        sql = sql & "'" & Replace(remitente, "'", "''") & "',"
        sql = sql & "'" & Replace(destinatario, "'", "''") & "',"
        sql = sql & "'" & Replace(asunto, "'", "''") & "',"
        sql = sql & "'" & Replace(msg, "'", "''") & "',"
        ' Date and time are written with the current culture's short formats, so the stored text
        ' depends on the machine's regional settings.
        sql = sql & "'" & Date.Now.ToShortDateString & "',"
        sql = sql & "'" & Date.Now.ToShortTimeString & "',"
        sql = sql & estado & ","
        sql = sql & cliente & ","
        sql = sql & "'" & Replace(tipo, "'", "''") & "')"
        bd.Insert_BD_Local("Historial_Promociones", sql)
    End Sub

    Public Function LimpiarHtml(html As String) As String
        Try
            ' Strips from each "<" to the next ">" or to the end of the text: "a<b>c" gives "ac"
            ' and "5 < 6" gives "5 ". Entities such as &nbsp; are kept; a null input makes Replace
            ' throw and yields an empty string.
            Return System.Text.RegularExpressions.Regex.Replace(html, "<[^>]*(>|$)", "")
        Catch exp As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Next history id is the current maximum plus one. For example, 41 gives 42, while an empty
    ''' table (MAX returns null) or no row gives 1.
    ''' </summary>
    Private Function ObtenerIDHistorial() As Integer
        Dim idHistorial As Integer = 1
        Dim sql As String = "select max(id_historial) id_historial from Historial_Correo"
        Dim rs As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        If rs.Read Then
            If Not IsDBNull(rs("id_historial")) Then
                idHistorial = IIf(IsDBNull(rs("id_historial")), 0, Int32.Parse(rs("id_historial").ToString) + 1)
            End If
        Else
            idHistorial = 1
        End If
        ' A stored maximum of -1 would give 0 here, so the id is forced back to 1.
        If idHistorial = 0 Then
            idHistorial = 1
        End If
        rs.Close()
        Return idHistorial
    End Function

    ''' <summary>
    ''' Returns the number of rows in Seg_cliente from the connection passed in, and 3000 only when
    ''' no row is read or the count is null.
    ''' </summary>
    Private Function CorreosRestantes(ByVal bd As Utilidades.ConexionBD) As Integer
        Dim correos As Integer = 3000
        Dim sql As String = "select count(*) as correos from Seg_cliente"
        Dim rs As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        If rs.Read Then
            correos = IIf(IsDBNull(rs("correos")), 3000, rs("correos"))
        End If
        rs.Close()
        Return correos
    End Function

    ''' <summary>
    ''' Copies the first Seg_signup row into the contact and provider fields, with null columns
    ''' becoming empty strings. With no row, the fields are left unchanged.
    ''' </summary>
    Private Sub CargarDatosSignup(bd As Utilidades.ConexionBD)
        Dim rs As DataTableReader = bd.ConsultaBD_DataTableReader("select * from Seg_signup")
        If rs.Read Then
            remitentes = IIf(IsDBNull(rs("usuario")), "", rs("usuario"))
            nombreContacto = IIf(IsDBNull(rs("nombre")), "", rs("nombre"))
            nombreProveedor = IIf(IsDBNull(rs("proveedor")), "", rs("proveedor"))
            telefonoSMS = IIf(IsDBNull(rs("telefono")), "", rs("telefono"))
            vendedorProveedor = IIf(IsDBNull(rs("vendedor")), "", rs("vendedor"))
            mailContacto = IIf(IsDBNull(rs("email")), "", rs("email"))
            idProveedor = IIf(IsDBNull(rs("id_grupo")), "", rs("id_grupo"))
            idContacto = IIf(IsDBNull(rs("id_usuario")), "", rs("id_usuario"))
            registro = IIf(IsDBNull(rs("registro")), "", rs("registro"))
        End If
        rs.Close()
    End Sub
    ''' <summary>
    ''' Reads maxCorreos from the local parameters table, giving 0 for null or no row. The send
    ''' methods take their count from the service, not from this function.
    ''' </summary>
    Public Function CorreosDisponibles() As Integer
        Dim creditos As Integer = 0
        Dim rs As DataTableReader
        Dim sql As String = "SELECT * FROM Cat_Parametros"
        rs = bd.ConsultaBD_DataTableReader(sql)
        If rs.Read Then
            creditos = IIf(IsDBNull(rs("maxCorreos")), 0, rs("maxCorreos"))
        End If
        rs.Close()
        Return creditos
    End Function

    ''' <summary>
    ''' Returns nombreDefault, the same value CargarDatos uses as the credit-service key. A null
    ''' becomes "0" through the Integer default, and a missing row gives an empty string.
    ''' </summary>
    Public Function ObtenerIdentificadorCorreos() As String
        Dim identificador As String = ""
        Dim rs As DataTableReader
        Dim sql As String = "SELECT * FROM Cat_Parametros"
        rs = bd.ConsultaBD_DataTableReader(sql)
        If rs.Read Then
            identificador = IIf(IsDBNull(rs("nombreDefault")), 0, rs("nombreDefault"))
        End If
        rs.Close()
        Return identificador
    End Function
End Class
