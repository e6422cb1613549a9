' Holds one kiosk type: its id, name and last-update time. With no reset method, a new instance
' starts at the language defaults: id 0, name Nothing, and a date of midnight on January 1 of year
' 1.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipoKiosco


    Private _Kiosco_Tipo_Id As Integer
    Private _Kiosco_Tipo_Nombre As String
    Private _Kiosco_Tipo_Fecha_Ult_Actualizacion As DateTime

    Public Property Kiosco_Tipo_Id As Integer
        Get
            Return Me._Kiosco_Tipo_Id
        End Get
        Set(ByVal value As Integer)
            Me._Kiosco_Tipo_Id = value
        End Set
    End Property

    Public Property Kiosco_Tipo_Nombre() As String
        Get
            Return Me._Kiosco_Tipo_Nombre
        End Get
        Set(ByVal value As String)
            Me._Kiosco_Tipo_Nombre = value
        End Set
    End Property

    Public Property Kiosco_Tipo_Fecha_Ult_Actualizacion() As DateTime
        Get
            Return Me._Kiosco_Tipo_Fecha_Ult_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Kiosco_Tipo_Fecha_Ult_Actualizacion = value
        End Set
    End Property

End Class
End Namespace
