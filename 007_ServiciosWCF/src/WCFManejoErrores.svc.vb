' Exposes Msg_Message_Save by passing all eight arguments unchanged to the business-layer
' Msg_Message.Save and returning its string.
Imports WELVAVEX.ControlBussness
Imports WELVAVEX.AccesoTablas

Partial Public Class WCFManejoErrores
    Implements IWCFManejoErrores

#Region "Metodo Insertar o Actualizar Mensaje en la tabla Mensajes"
    Function Msg_Message_Save(
        pEmp_ID As Integer,
        pSuc_ID As Integer,
        pCaja_ID As Integer,
        pModulo_Id As Integer,
        pFecha As DateTime,
        pCodigo As String,
        pDescripcion As String,
        pDescripcion_Full As String) As String Implements IWCFManejoErrores.Msg_Message_Save
        Try
            Return Msg_Message.Save(pEmp_ID, pSuc_ID, pCaja_ID, pModulo_Id, pFecha, pCodigo, pDescripcion, pDescripcion_Full)
        Catch ex As Exception
            ' A bare Throw rethrows the original exception with its stack trace intact, and WCF
            ' then reports it to the client as a fault.
            Throw
        End Try
    End Function

#End Region

End Class
