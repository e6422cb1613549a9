' Service that forwards bulk send and receive requests to a new TInterfazCedi on each call,
' passing the caller's connection string through and returning its string result unchanged.
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required mode makes service activation fail unless the host enables ASP.NET compatibility.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFInterfazCedi
    Implements IWCFInterfazCedi

    Public Function Interfaz_Tercero_Enviar_Documentos_Masivo(pConexion As String) As String Implements IWCFInterfazCedi.Interfaz_Tercero_Enviar_Documentos_Masivo
        Return New TInterfazCedi().Interfaz_Tercero_Enviar_Masivo_Nuevo(pConexion)
    End Function

    Public Function Interfaz_Tercero_Recibir_Documentos_Masivo(pConexion As String) As String Implements IWCFInterfazCedi.Interfaz_Tercero_Recibir_Documentos_Masivo
        Return New TInterfazCedi().Interfaz_Tercero_Recibir_Masivo_Nuevo(pConexion)
    End Function



End Class
