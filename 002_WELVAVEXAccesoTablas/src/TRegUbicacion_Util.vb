' Holds one location-change request record: a text request id, company, call-center, location and
' detail ids, an applied flag with its date, the requesting user and request date, and initial and
' final coordinate pairs. Each field has a pass-through read/write property. Initialize resets all
' thirteen fields, giving both dates the current time rather than a fixed placeholder.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegUbicacion_Util

#Region " Atributos "

    ''' <summary>
    ''' Declared String although the other ids here are Integer, so the request id can hold any
    ''' text.
    ''' </summary>
    Private _Loc_Solicitud_Id As String
    Private _Emp_id As Integer
    Private _CC_Id As Integer
    ''' <summary>
    ''' Integer here, so only numeric location ids within Integer range fit this record.
    ''' </summary>
    Private _Ubicacion_Id As Integer
    Private _Detalle_Id As Integer
    ''' <summary>
    ''' False after Initialize; the applied date is not tied to this flag and is set to the current
    ''' time regardless.
    ''' </summary>
    Private _Loc_Aplicada As Boolean
    ''' <summary>
    ''' The fields are declared Date while their properties use DateTime. In Visual Basic these are
    ''' the same type, so no conversion occurs between them.
    ''' </summary>
    Private _Loc_Fecha_Aplicada As Date
    Private _Usuario_Id_Solicita As Integer
    Private _Loc_Fecha_Solicitud As Date
    ''' <summary>
    ''' Initial and final coordinates are separate Double pairs, so the before and after positions
    ''' of a request can be stored side by side; all four are 0 after Initialize.
    ''' </summary>
    Private _Loc_Latitud_Inicial As Double
    Private _Loc_Longitud_Inicial As Double
    Private _Loc_Latitud_Final As Double
    Private _Loc_Longitud_Final As Double


#End Region

#Region " Propiedades "

    Public Property Loc_Solicitud_Id() As String
        Get
            Return _Loc_Solicitud_Id
        End Get
        Set(ByVal valor As String)
            _Loc_Solicitud_Id = valor
        End Set
    End Property
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal valor As Integer)
            _Emp_id = valor
        End Set
    End Property
    Public Property Ubicacion_Id() As Integer
        Get
            Return _Ubicacion_Id
        End Get
        Set(ByVal valor As Integer)
            _Ubicacion_Id = valor
        End Set
    End Property
    Public Property Detalle_Id() As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(ByVal valor As Integer)
            _Detalle_Id = valor
        End Set
    End Property
    Public Property CC_Id() As Integer
        Get
            Return _CC_Id
        End Get
        Set(ByVal valor As Integer)
            _CC_Id = valor
        End Set
    End Property
    Public Property Loc_Aplicada() As Boolean
        Get
            Return _Loc_Aplicada
        End Get
        Set(ByVal valor As Boolean)
            _Loc_Aplicada = valor
        End Set
    End Property
    Public Property Usuario_Id_Solicita() As Integer
        Get
            Return _Usuario_Id_Solicita
        End Get
        Set(ByVal valor As Integer)
            _Usuario_Id_Solicita = valor
        End Set
    End Property
    Public Property Loc_Fecha_Solicitud() As DateTime
        Get
            Return _Loc_Fecha_Solicitud
        End Get
        Set(ByVal valor As DateTime)
            _Loc_Fecha_Solicitud = valor
        End Set
    End Property
    Public Property Loc_Fecha_Aplicada() As DateTime
        Get
            Return _Loc_Fecha_Aplicada
        End Get
        Set(ByVal valor As DateTime)
            _Loc_Fecha_Aplicada = valor
        End Set
    End Property
    Public Property Loc_Latitud_Inicial() As Double
        Get
            Return _Loc_Latitud_Inicial
        End Get
        Set(ByVal valor As Double)
            _Loc_Latitud_Inicial = valor
        End Set
    End Property
    Public Property Loc_Longitud_Inicial() As Double
        Get
            Return _Loc_Longitud_Inicial
        End Get
        Set(ByVal valor As Double)
            _Loc_Longitud_Inicial = valor
        End Set
    End Property
    Public Property Loc_Latitud_Final() As Double
        Get
            Return _Loc_Latitud_Final
        End Get
        Set(ByVal valor As Double)
            _Loc_Latitud_Final = valor
        End Set
    End Property
    Public Property Loc_Longitud_Final() As Double
        Get
            Return _Loc_Longitud_Final
        End Get
        Set(ByVal valor As Double)
            _Loc_Longitud_Final = valor
        End Set
    End Property

#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Resets every field: ids and coordinates to 0, Loc_Aplicada to False, and both dates to Now,
    ''' the current local date and time.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Ubicacion_Id = 0
        _CC_Id = 0
        _Detalle_Id = 0
        _Loc_Aplicada = False
        ' Because Now is read at call time, two calls to Initialize give different timestamps, and
        ' the applied and requested dates can differ by a few ticks.
        _Loc_Fecha_Aplicada = Now
        _Loc_Fecha_Solicitud = Now
        _Loc_Latitud_Final = 0
        _Loc_Latitud_Inicial = 0
        _Loc_Longitud_Final = 0
        _Loc_Longitud_Inicial = 0
        ' Assigning the Integer 0 to a String field converts it implicitly, so the request id
        ' reads "0" rather than an empty string after Initialize.
        _Loc_Solicitud_Id = 0
        _Usuario_Id_Solicita = 0


    End Sub

#End Region

End Class

End Namespace
