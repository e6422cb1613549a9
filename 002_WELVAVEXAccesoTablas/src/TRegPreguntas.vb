' Holds one question row as a plain record: two integer identifiers, a description, a type code,
' an active flag, a date window, an update stamp and an optional list of per-branch entries. Every
' property stores and returns its field with no checks, and Initialize puts each field into a
' known starting state before the record is filled or reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPreguntas
    Private _Emp_id As Integer
    Private _Pregunta_id As Integer
    Private _Descripcion As String
    Private _Tipo As Integer
    Private _Activa As Boolean
    Private _Fecha_Inicial As Date
    Private _Fecha_Final As Date
    Private _Fec_Actualizacion As Date
    ''' <summary>
    ''' The getter hands out this same list reference, not a copy, so a caller that adds or removes
    ''' entries changes this record. The field is Nothing until a list is assigned, and Initialize
    ''' sets it back to Nothing, so callers must check before iterating.
    ''' </summary>
    Private _Sucursales As List(Of TRegPreguntaXSucursal)
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property
    Public Property Pregunta_id() As Integer
        Get
            Return _Pregunta_id
        End Get
        Set(ByVal Value As Integer)
            _Pregunta_id = Value
        End Set
    End Property

    Public Property Descripcion As String
        Get
            Return _Descripcion
        End Get
        Set(value As String)
            _Descripcion = value
        End Set
    End Property

    Public Property Tipo As Integer
        Get
            Return _Tipo
        End Get
        Set(value As Integer)
            _Tipo = value
        End Set
    End Property

    Public Property Activa As Boolean
        Get
            Return _Activa
        End Get
        Set(value As Boolean)
            _Activa = value
        End Set
    End Property

    Public Property Fecha_Inicial As Date
        Get
            Return _Fecha_Inicial
        End Get
        Set(value As Date)
            _Fecha_Inicial = value
        End Set
    End Property

    Public Property Fecha_Final As Date
        Get
            Return _Fecha_Final
        End Get
        Set(value As Date)
            _Fecha_Final = value
        End Set
    End Property

    Public Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Property Sucursales As List(Of TRegPreguntaXSucursal)
        Get
            Return _Sucursales
        End Get
        Set(value As List(Of TRegPreguntaXSucursal))
            _Sucursales = value
        End Set
    End Property

    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Pregunta_id = 0
        Me._Descripcion = ""
        Me._Tipo = 0
        Me._Activa = False
        ' Now is read twice, so Fecha_Final can be a few ticks later than Fecha_Inicial; both
        ' carry the current time of day rather than midnight.
        Me._Fecha_Inicial = Now
        Me._Fecha_Final = Now
        ' The string becomes a Date through implicit conversion, which compiles only with Option
        ' Strict Off. The 1900-01-01 value differs from the #1/1/0001# default an unassigned Date
        ' field holds.
        Me._Fec_Actualizacion = "1900/01/01"
        Me._Sucursales = Nothing
    End Sub
End Class
End Namespace
