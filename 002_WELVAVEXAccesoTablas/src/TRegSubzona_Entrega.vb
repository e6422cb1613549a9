' Holds one delivery sub-zone record: company id, parent zone id, sub-zone id and name. Each field
' has a read/write property that stores and returns the value unchanged. Initialize zeroes the ids
' and empties the name so the instance can be reused.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegSubzona_Entrega

#Region " Atributos "

    Private _Emp_id As Integer
    Private _Zona_id As Integer
    Private _Subzona_id As Integer
    Private _Nombre As String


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
    Public Property Zona_id() As Integer
        Get
            Return _Zona_id
        End Get
        Set(ByVal valor As Integer)
            _Zona_id = valor
        End Set
    End Property
    Public Property Subzona_id() As Integer
        Get
            Return _Subzona_id
        End Get
        Set(ByVal valor As Integer)
            _Subzona_id = valor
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


#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Resets all four fields. The name becomes an empty string rather than Nothing, so string
    ''' operations on Nombre right after Initialize do not hit a null reference.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Zona_id = 0
        _Subzona_id = 0
        _Nombre = ""


    End Sub

#End Region

End Class

End Namespace
