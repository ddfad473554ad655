Public Class Envio
    Dim tempor As Threading.Timer
    Dim usuario, password, servidor As String
    Dim listaAdjuntos As List(Of String)
    Dim mensaje, asunto, destinatarios, nomRemitente As String
    ''' <summary>
    ''' Only stores the settings; nothing is sent until Enviar runs, which iterates listaAdjuntos
    ''' and so needs it to be a list, even an empty one.
    ''' </summary>
    Public Sub New(nomRemitente As String, usuario As String, password As String, servidor As String, asunto As String, mensaje As String, destinatarios As String, listaAdjuntos As List(Of String))
        Me.usuario = usuario
        Me.password = password
        Me.servidor = servidor
        Me.listaAdjuntos = listaAdjuntos
        Me.mensaje = mensaje
        Me.asunto = asunto
        Me.destinatarios = destinatarios
        Me.nomRemitente = nomRemitente
    End Sub

    ''' <summary>
    ''' Builds one message, sends it over SMTP and returns True, or False when any step from setup
    ''' to Send throws.
    ''' </summary>
    Public Function Enviar() As Boolean
        Dim correcto As Boolean = True
        Dim mail As New System.Net.Mail.MailMessage()
        Dim smtp As New System.Net.Mail.SmtpClient()

        Try
            smtp.Credentials = New Net.NetworkCredential(usuario, password)
            smtp.Host = servidor
            smtp.Port = 2525
            smtp.EnableSsl = True
            ' This setting is process-wide, so it also applies to other connections the program
            ' opens.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            ' Bcc.Add accepts a comma-separated address list, so every recipient is hidden from
            ' the others.
            mail.Bcc.Add(destinatarios)
            ' The login name doubles as the sender address, with nomRemitente as its display name.
            mail.From = New System.Net.Mail.MailAddress(usuario, nomRemitente, System.Text.Encoding.UTF8)
            mail.Subject = asunto
            mail.SubjectEncoding = System.Text.Encoding.UTF8
            mail.Body = mensaje
            mail.BodyEncoding = System.Text.Encoding.UTF8
            mail.Priority = System.Net.Mail.MailPriority.High
            mail.IsBodyHtml = False


            ' A missing file path throws here, skipping Send and returning False.
            For Each adj As String In listaAdjuntos
                mail.Attachments.Add(New System.Net.Mail.Attachment(adj))
            Next

            smtp.Send(mail)
        Catch ex As Exception
            MsgBox("", vbOKOnly, "")
            correcto = False
        Finally
            mail.Attachments.Dispose() ' Mono's MailMessage.Dispose leaves these open
            mail.Dispose()
            smtp.Dispose()
        End Try

        Return correcto
    End Function
End Class
