Imports System.ServiceModel

Namespace ServicioCorreosWCF

    ''' <summary>
    ''' Contrato del servicio remoto de créditos de correo.
    ''' </summary>
    <ServiceContract()>
    Public Interface IService1
        <OperationContract()>
        Function EstaActivo() As Boolean

        <OperationContract()>
        Function CorreosDisponibles(cuenta As String) As Integer

        <OperationContract()>
        Function ActualizarCreditos(cuenta As String, restar As Boolean) As Integer
    End Interface

End Namespace
