' Carries one offer-list row: a sequence number, company and offer ids, a Liga id and name, a list
' type and an update timestamp. Each property reads and writes its own private field with no
' checks, and Initialize is the only place in the class where defaults are set.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegListaOferta
    '============================================
    ' Ofertas Lista Table Structure 
    ' ======================================================================
    Private _Consecutivo As Integer
    Private _Emp_Id As Integer
    Private _Oferta_Id As Integer
    Private _Liga_Id As String
    Private _Liga_Nombre As String
    ''' <summary>
    ''' Fec_Actualizacion is a DateTime value type, so before Initialize it reads as
    ''' DateTime.MinValue rather than Nothing.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime
    Private _Tipo_Lista As String

    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(Value As Integer)
            _Consecutivo = Value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Oferta_Id() As Integer
        Get
            Return _Oferta_Id
        End Get
        Set(Value As Integer)
            _Oferta_Id = Value
        End Set
    End Property
    Public Property Liga_Id() As String
        Get
            Return _Liga_Id
        End Get
        Set(Value As String)
            _Liga_Id = Value
        End Set
    End Property
    Public Property Liga_Nombre() As String
        Get
            Return _Liga_Nombre
        End Get
        Set(Value As String)
            _Liga_Nombre = Value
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
    Public Property Tipo_Lista() As String
        Get
            Return _Tipo_Lista
        End Get
        Set(Value As String)
            _Tipo_Lista = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets numbers to zero and strings to empty, but stamps Fec_Actualizacion with the current
    ''' local time from Now, so two calls give different timestamps. No constructor in the class
    ''' runs it, so it has to be called after New to get these defaults.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Emp_Id = 0
        _Oferta_Id = 0
        _Liga_Id = ""
        _Liga_Nombre = ""
        _Fec_Actualizacion = Now
        _Tipo_Lista = ""
    End Sub
End Class
End Namespace
