' Declares a WCF contract with two operations, each taking one string parameter and returning a
' string.
Imports System.ServiceModel

<ServiceContract()>
Public Interface IWCFInterfazCedi

        <OperationContract()>
        Function Interfaz_Tercero_Enviar_Documentos_Masivo(pConexion As String) As String

        <OperationContract()>
        Function Interfaz_Tercero_Recibir_Documentos_Masivo(pConexion As String) As String

    End Interface
