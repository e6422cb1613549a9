' Links a Usuario_Id to a Horario_Id with an update date; each is kept in a field that the
' matching property reads and writes unchanged.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegHorarioXUsuarioDash
    Private _Usuario_Id As Integer
    Private _Horario_Id As Integer
    Private _Fec_Actualizacion As Date


    Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set
            _Usuario_Id = Value
        End Set
    End Property

    Property Horario_Id As Integer
        Get
            Return _Horario_Id
        End Get
        Set
            _Horario_Id = Value
        End Set
    End Property

    Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Both ids return to 0, and the date becomes 1900/01/01, converted from a string at run time.
    ''' </summary>
    Sub Initialize()
        _Usuario_Id = 0
        _Horario_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class

End Namespace
