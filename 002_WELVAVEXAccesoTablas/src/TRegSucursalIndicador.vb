' Holds one TRegSucursalIndicador record: Id, Nombre, a TipoValor string with a Double Valor,
' three notification flags, the user, MensajeError, the update time and Menu_Id. The flags are
' independent Booleans, so any combination can be set, including all or none. TipoValor is only
' text, and nothing here reads Valor according to it.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalIndicador

    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property


    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property


    Private _TipoValor As String
    Public Property TipoValor() As String
        Get
            Return _TipoValor
        End Get
        Set(value As String)
            _TipoValor = value
        End Set
    End Property


    Private _Valor As Double
    Public Property Valor() As Double
        Get
            Return _Valor
        End Get
        Set(value As Double)
            _Valor = value
        End Set
    End Property


    Private _Notificacion_SMS As Boolean
    Public Property Notificacion_SMS() As Boolean
        Get
            Return _Notificacion_SMS
        End Get
        Set(value As Boolean)
            _Notificacion_SMS = value
        End Set
    End Property


    Private _Notificacion_EMail As Boolean
    Public Property Notificacion_EMail() As Boolean
        Get
            Return _Notificacion_EMail
        End Get
        Set(value As Boolean)
            _Notificacion_EMail = value
        End Set
    End Property


    Private _Notificacion_WhatSap As Boolean
    Public Property Notificacion_WhatSap() As Boolean
        Get
            Return _Notificacion_WhatSap
        End Get
        Set(value As Boolean)
            _Notificacion_WhatSap = value
        End Set
    End Property


    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property


    ''' <summary>
    ''' Only stored; no method in this class fills it.
    ''' </summary>
    Private _MensajeError As String
    Public Property MensajeError() As String
        Get
            Return _MensajeError
        End Get
        Set(value As String)
            _MensajeError = value
        End Set
    End Property

    ''' <summary>
    ''' The field is declared as Date and the property as DateTime. In VB these are the same type,
    ''' so no conversion takes place.
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property

    Private _Menu_Id As Integer
    Public Property Menu_Id() As Integer
        Get
            Return _Menu_Id
        End Get
        Set(ByVal value As Integer)
            _Menu_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field: all three notification flags become False, and Fec_Actualizacion takes
    ''' the local time of the call.
    ''' </summary>
    Public Sub Initialize()

        _Id = 0
        _Nombre = ""
        _TipoValor = ""
        _Valor = 0
        _Notificacion_SMS = False
        _Notificacion_EMail = False
        _Notificacion_WhatSap = False
        _Usuario_Id = 0
        _MensajeError = ""
        _Fec_Actualizacion = Now()
        _Menu_Id = 0
    End Sub
End Class
End Namespace
