' Declares the error-handling service contract: an argument-less DoWork operation and
' Msg_Message_Save, which takes eight message fields and returns a string without needing a
' connection string.
Imports System.ServiceModel

<ServiceContract()>
Public Interface IWCFManejoErrores

    <OperationContract()>
    Sub DoWork()

#Region "Metodo Insertar o Actualizar Mensaje en la tabla Mensajes"
    <OperationContract()>
    Function Msg_Message_Save(
        pEmp_ID As Integer,
        pSuc_ID As Integer,
        pCaja_ID As Integer,
        pModulo_Id As Integer,
        pFecha As DateTime,
        pCodigo As String,
        pDescripcion As String,
        pDescripcion_Full As String) As String
#End Region

End Interface
