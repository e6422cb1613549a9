' Holds one row that relates Aseg_Id, Cadena_Id and Cliente_Id, along with a user id and an update
' date. The properties pass values straight to and from private fields. Initialize zeroes every id
' and sets the date from "1900/01/01". Before that call the date holds DateTime.MinValue.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAseguradoraXCadena
    Private _Id As Int32
    Private _Aseg_Id As Int32
    Private _Cadena_Id As Int32
    Private _Cliente_Id As Int32
    Private _Usuario_Id As Int32
    Private _Fec_Actualizacion As DateTime

    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set(ByVal Value As Int32)
            _Id = Value
        End Set
    End Property
    Public Property Aseg_Id() As Int32
        Get
            Return _Aseg_Id
        End Get
        Set(ByVal Value As Int32)
            _Aseg_Id = Value
        End Set
    End Property
    Public Property Cadena_Id() As Int32
        Get
            Return _Cadena_Id
        End Get
        Set(ByVal Value As Int32)
            _Cadena_Id = Value
        End Set
    End Property
    Public Property Cliente_Id() As Int32
        Get
            Return _Cliente_Id
        End Get
        Set(ByVal Value As Int32)
            _Cliente_Id = Value
        End Set
    End Property
    Public Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Int32)
            _Usuario_Id = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' To reuse an instance for another row, call this first. The setters never clear fields, so
    ''' any field the new row leaves unset would otherwise keep the old value.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Aseg_Id = 0
        Me._Cadena_Id = 0
        Me._Cliente_Id = 0
        Me._Usuario_Id = 0
        ' The text is converted implicitly to January 1, 1900.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
