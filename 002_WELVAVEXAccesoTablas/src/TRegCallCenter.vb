' Holds one call-center record as a plain mutable object. Each of its seven private fields has a
' matching read/write property that stores and returns the value unchanged, with no validation.
' Initialize puts most of the record back to blank values so one instance can be refilled and
' reused.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegCallCenter

#Region " Atributos "

    Private _Emp_id As Integer
    Private _CC_id As Integer
    Private _Nombre As String
    Private _Cadena_id As Integer
    Private _CC_Mail As String
    Private _CC_Telefonos As String
    ''' <summary>
    ''' Initialize does not touch this field. On a fresh instance it stays at DateTime's default of
    ''' 1 January 0001 00:00, and on a reused instance it keeps the last value assigned.
    ''' </summary>
    Private _CC_Fec_Actualizacion As DateTime

#End Region

#Region " Propiedades "

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal valor As Integer)
            _Emp_id = valor
        End Set
    End Property
    Public Property CC_id() As Integer
        Get
            Return _CC_id
        End Get
        Set(ByVal valor As Integer)
            _CC_id = valor
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal valor As String)
            _Nombre = valor
        End Set
    End Property
    Public Property Cadena_id() As Integer
        Get
            Return _Cadena_id
        End Get
        Set(ByVal valor As Integer)
            _Cadena_id = valor
        End Set
    End Property
    Public Property CC_Mail() As String
        Get
            Return _CC_Mail
        End Get
        Set(ByVal valor As String)
            _CC_Mail = valor
        End Set
    End Property
    Public Property CC_Telefonos() As String
        Get
            Return _CC_Telefonos
        End Get
        Set(ByVal valor As String)
            _CC_Telefonos = valor
        End Set
    End Property
    Public Property CC_Fec_Actualizacion() As DateTime
        Get
            Return _CC_Fec_Actualizacion
        End Get
        Set(ByVal valor As DateTime)
            _CC_Fec_Actualizacion = valor
        End Set
    End Property

#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Sets the three ids to 0 and the three text fields to empty strings rather than Nothing, so
    ''' callers can read Nombre, CC_Mail or CC_Telefonos afterwards without a null check.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _CC_id = 0
        _Nombre = ""
        _Cadena_id = 0
        _CC_Mail = ""
        _CC_Telefonos = ""

    End Sub

#End Region

End Class

End Namespace
