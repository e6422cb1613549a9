' STAND-IN, not the real client: the insurer's diagnosis web service (the generated client of the
' service reference WSFicohsa and its wrapper TDiagnosticos) is not in the sources and the service
' can't be had here. It holds only the members TAseguradora.Devuelve_Diagnosticos_Interfaz calls.
' Devuelve_Diagnosticos answers that the service is not available, so that method returns False
' with this message and leaves the stored diagnosis catalog as it is.
' Compiled into part 011 (WELVAVEXCatalogos.vbproj), so the names are WELVAVEX.Catalogos.*.

Namespace WSFicohsa

    ''' <summary>One answer of the service: its list of diagnoses.</summary>
    Public Class clDiagnosticos
        Public Property diagnostico As clDetDiagnostico()
    End Class

    ''' <summary>One diagnosis: its code and its text.</summary>
    Public Class clDetDiagnostico
        Public Property codDiagnos As String
        Public Property txtDiagnos As String
    End Class

End Namespace

''' <summary>Reads the diagnosis catalog from the insurer's service at pUrl.</summary>
Public Class TDiagnosticos
    Private ReadOnly _Url As String

    Public Sub New(ByVal pUrl As String, ByVal pUsuario As String, ByVal pPassword As String, ByVal pPublicacion As Integer)
        _Url = pUrl
    End Sub

    Public Function Devuelve_Diagnosticos() As WSFicohsa.clDiagnosticos()
        Throw New NotSupportedException("El servicio de diagnósticos de la aseguradora no está disponible: " & _Url)
    End Function
End Class
