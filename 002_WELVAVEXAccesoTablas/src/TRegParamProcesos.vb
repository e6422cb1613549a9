' Holds two file-related strings, ArchivoSAP and ArchivoLDCOM, behind get/set properties. There is
' no Initialize, so both read Nothing until assigned, and callers should check them before
' building paths from them.
Namespace WELVAVEX.AccesoTablas

Public Class TRegParamProcesos

#Region "Variables"

    Private _ArchivoSAP As String
    Private _ArchivoLDCOM As String
#End Region

#Region "Propiedades"
    Public Property ArchivoSAP() As String
        Get
            Return _ArchivoSAP
        End Get
        Set(ByVal Value As String)
            _ArchivoSAP = Value
        End Set
    End Property
    Public Property ArchivoLDCOM() As String
        Get
            Return _ArchivoLDCOM
        End Get
        Set(ByVal Value As String)
            _ArchivoLDCOM = Value
        End Set
    End Property


#End Region

End Class
End Namespace
