' Stand-in for the remote credits web service (WCF, ServicioCorreosWCF.IService1): it hosts the
' library's own contract over BasicHttpBinding at both paths the library calls and keeps a count of
' credits per account, given at its start as cuenta=n arguments.
Imports System.ServiceModel
Imports ServicioCorreos.ServicioCorreosWCF

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single)>
Public Class ServicioCreditos
    Implements IService1

    Private ReadOnly creditos As New Dictionary(Of String, Integer)

    Public Function EstaActivo() As Boolean Implements IService1.EstaActivo
        Return True
    End Function

    Public Function CorreosDisponibles(cuenta As String) As Integer Implements IService1.CorreosDisponibles
        Dim n As Integer = 0
        creditos.TryGetValue(cuenta, n)
        Return n
    End Function

    Public Function ActualizarCreditos(cuenta As String, restar As Boolean) As Integer Implements IService1.ActualizarCreditos
        If restar AndAlso creditos.ContainsKey(cuenta) Then
            creditos(cuenta) -= 1
        End If
        Return CorreosDisponibles(cuenta)
    End Function

    Public Shared Sub Main(args As String())
        Dim servicio As New ServicioCreditos
        For Each arg As String In args
            Dim partes As String() = arg.Split("="c)
            servicio.creditos(partes(0)) = Integer.Parse(partes(1))
        Next
        Dim host As New ServiceHost(servicio)
        For Each ruta As String In {"http://localhost:80/Service1.svc", "http://localhost:80/ServicioCorreos/Service1.svc"}
            host.AddServiceEndpoint(GetType(IService1), New BasicHttpBinding(), ruta)
        Next
        host.Open()
        Console.WriteLine("Servicio de créditos escuchando")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
