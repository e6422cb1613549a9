' Has the same shape as TRegAseguradoraXCadena plus a Comision value. It holds one row tying
' Aseg_Id, Cadena_Id and Cliente_Id together, with a user id and update date, in private fields
' behind pass-through properties. Initialize sets every numeric field to 0 and the date to
' 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAseguradoraXCadenaAdmSeguro
    Private _Id As Int32
    Private _Aseg_Id As Int32
    Private _Cadena_Id As Int32
    Private _Cliente_Id As Int32
    Private _Usuario_Id As Int32
    Private _Fec_Actualizacion As DateTime
    ''' <summary>
    ''' A Double, so fractional values are kept. The setter imposes no range or sign.
    ''' </summary>
    Private _Comision As Double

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
    Public Property Comision() As Double
        Get
            Return _Comision
        End Get
        Set(ByVal Value As Double)
            _Comision = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the record in place, with Comision included among the fields set to 0. It must be
    ''' called explicitly to get the 1900-01-01 date instead of DateTime.MinValue.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Aseg_Id = 0
        Me._Cadena_Id = 0
        Me._Cliente_Id = 0
        Me._Usuario_Id = 0
        Me._Fec_Actualizacion = "1900/01/01"
        Me._Comision = 0
    End Sub

End Class
End Namespace
