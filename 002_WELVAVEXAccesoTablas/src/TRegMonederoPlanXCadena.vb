' Holds one row linking a Monedero plan to a Cadena and a Cliente, with its own Id, the user id
' and an update date. Each property reads or writes one private field. Initialize zeroes every id
' and sets Fec_Actualizacion to 1 January 1900.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoPlanXCadena
    '==================================================================
    ' MonederoPlanCadena Table Structure 
    ' ======================================================================
    Private _Id As Integer
    Private _Monedero_Id As Integer
    Private _Cadena_Id As Integer
    ''' <summary>
    ''' Cadena_Id and Cliente_Id are separate Integers, both zero after Initialize. The class does
    ''' not require either one to be set, nor does it prevent both from being set.
    ''' </summary>
    Private _Cliente_Id As Integer
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As DateTime
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Monedero_Id() As Integer
        Get
            Return _Monedero_Id
        End Get
        Set(Value As Integer)
            _Monedero_Id = Value
        End Set
    End Property

    Public Property Cadena_Id() As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(Value As Integer)
            _Cadena_Id = Value
        End Set
    End Property
    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
   
    '-----------------------------------------------------
    Public Sub Initialize()
        ' The date default here is a fixed 1 January 1900 converted from text, not Now as in the
        ' card and list records, so a reset row carries no current time. No constructor in the
        ' class calls this.
        _Id = 0
        _Monedero_Id = 0
        _Cadena_Id = 0
        _Cliente_Id = 0
        _Usuario_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
