' Service that handles a message-save request by passing all its arguments to a new TCatalogo on
' each call and returning that call's string result unchanged.
Imports WELVAVEX.ControlBussness

<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)> _
Public Class ManejoErrores
    Implements IWCFManejoErrores

    Public Sub DoWork() Implements IWCFManejoErrores.DoWork
    End Sub


    ''' <summary>
    ''' The eight arguments are forwarded in the same order, so this signature must stay in step
    ''' with TCatalogo.Msg_Message_Save.
    ''' </summary>
    Public Function Msg_Message_Save(pEmp_ID As Integer, pSuc_ID As Integer, pCaja_ID As Integer, pModulo_Id As Integer, pFecha As Date, pCodigo As String, pDescripcion As String, pDescripcion_Full As String) As String Implements IWCFManejoErrores.Msg_Message_Save
        Return New TCatalogo().Msg_Message_Save(pEmp_ID, pSuc_ID, pCaja_ID, pModulo_Id, pFecha, pCodigo, pDescripcion, pDescripcion_Full)
    End Function
End Class
