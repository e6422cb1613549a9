' WCF contract with three operations: a parameterless DoWork, sending an e-mail record under a
' connection argument, and uploading a whole file's bytes to a virtual path.
Imports System.ServiceModel

<ServiceContract()>
Public Interface IWCFComunicacion

    <OperationContract()>
    Sub DoWork()

#Region "TRegMail"

    <OperationContract()>
    Function Email_Send(ByVal pConexion As String, ByVal pEmail As WELVAVEX.AccesoTablas.TRegEmail) As String


#End Region

    <OperationContract()>
    Function UploadFile(ByVal VirtualPath As String, ByVal Name As String, ByVal Content As Byte()) As Boolean


End Interface
