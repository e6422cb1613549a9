' Holds one Tarjeta_Id's Rango_Inicial and Rango_Final with a Long Consecutivo as plain get/set
' properties, and Initialize empties or zeroes them.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegTarjetaRango
    Private _Emp_Id As Integer
    Private _Tarjeta_Id As Integer
    ''' <summary>
    ''' Both range ends are strings, so they keep leading zeros but compare by character, not by
    ''' number: "9" sorts after "10".
    ''' </summary>
    Private _Rango_Inicial As String
    Private _Rango_Final As String
    ''' <summary>
    ''' Consecutivo is a Long. The class never increments it; it only stores what the setter or
    ''' Initialize gives it.
    ''' </summary>
    Private _Consecutivo As Long

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Tarjeta_Id As Integer
        Get
            Return _Tarjeta_Id
        End Get
        Set(ByVal value As Integer)
            _Tarjeta_Id = value
        End Set
    End Property

    Public Property Rango_Inicial As String
        Get
            Return _Rango_Inicial
        End Get
        Set(ByVal value As String)
            _Rango_Inicial = value
        End Set
    End Property

    Public Property Rango_Final As String
        Get
            Return _Rango_Final
        End Get
        Set(ByVal value As String)
            _Rango_Final = value
        End Set
    End Property

    Public Property Consecutivo As Long
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Long)
            _Consecutivo = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Tarjeta_Id = 0
        _Rango_Inicial = ""
        _Rango_Final = ""
        _Consecutivo = 0
    End Sub
End Class
End Namespace
