' Carries one row that pairs an Autorizador_Id with a Servicio_Id, together with Codigo_Origen,
' Articulo_Id, amounts, a Server and Port, a SubTipo and an update date, as plain get/set
' properties with no logic. Initialize zeroes the numbers, empties the text and moves the date to
' a fixed day in 1900.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorServicioXServicio
    Private _Emp_Id As Integer
    Private _Autorizador_Id As Integer
    Private _Servicio_Id As Integer
    Private _Codigo_Origen As String
    Private _Articulo_Id As String
    ''' <summary>
    ''' Monto and Comision are Double, a binary floating-point type, so a value such as 0.1 is held
    ''' only approximately. Adding many of them can leave small errors in the last digits, and
    ''' equality tests on the results may fail.
    ''' </summary>
    Private _Monto As Double
    Private _Comision As Double
    Private _Server As String
    ''' <summary>
    ''' Port is a plain Integer, and nothing here keeps it inside the 0 to 65535 range a network
    ''' port needs. Server is free text that is never parsed.
    ''' </summary>
    Private _Port As Integer
    Private _SubTipo As Integer
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Autorizador_Id As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            _Autorizador_Id = value
        End Set
    End Property

    Public Property Servicio_Id As Integer
        Get
            Return _Servicio_Id
        End Get
        Set(ByVal value As Integer)
            _Servicio_Id = value
        End Set
    End Property

    Public Property Codigo_Origen As String
        Get
            Return _Codigo_Origen
        End Get
        Set(ByVal value As String)
            _Codigo_Origen = value
        End Set
    End Property

    Public Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Monto As Double
        Get
            Return _Monto
        End Get
        Set(ByVal value As Double)
            _Monto = value
        End Set
    End Property

    Public Property Comision As Double
        Get
            Return _Comision
        End Get
        Set(ByVal value As Double)
            _Comision = value
        End Set
    End Property

    Public Property Server As String
        Get
            Return _Server
        End Get
        Set(ByVal value As String)
            _Server = value
        End Set
    End Property

    Public Property Port As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
        End Set
    End Property

    Public Property SubTipo As Integer
        Get
            Return _SubTipo
        End Get
        Set(ByVal value As Integer)
            _SubTipo = value
        End Set
    End Property


    Public Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Autorizador_Id = 0
        _Servicio_Id = 0
        _Codigo_Origen = ""
        _Articulo_Id = ""
        _Monto = 0
        _Comision = 0
        _Server = ""
        _Port = 0
        _SubTipo = 0
        ' Assigning a String literal to a Date relies on VB's implicit conversion, which needs
        ' Option Strict Off to compile. The result is a fixed day in 1900 rather than Date's
        ' default of year 1.
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
