' Holds one record tying a branch to a call center and a zone, with the branch name, a zone order
' value, an update date and an Integer named Cadena. Each field is exposed through a read/write
' property that passes the value through unchanged. Initialize resets most of the fields for
' reuse.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegSucursalZona

#Region " Atributos "

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    ''' <summary>
    ''' Initialize does not reset this field. A fresh instance reads Nothing here, and a reused one
    ''' keeps the last name assigned.
    ''' </summary>
    Private _Suc_Nombre As String
    Private _CC_Id As Integer
    Private _Zona_id As Integer
    ''' <summary>
    ''' Zona_Orden is a Long, while the other numeric fields of this record are Integer.
    ''' </summary>
    Private _Zona_Orden As Long
    Private _Zona_Fec_Actualizacion As Date
    Private _Cadena As Integer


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
    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal valor As Integer)
            _Suc_id = valor
        End Set
    End Property
    Public Property Suc_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal valor As String)
            _Suc_Nombre = valor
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
    Public Property Zona_id() As Integer
        Get
            Return _Zona_id
        End Get
        Set(ByVal valor As Integer)
            _Zona_id = valor
        End Set
    End Property
    Public Property Zona_Orden() As Long
        Get
            Return _Zona_Orden
        End Get
        Set(ByVal valor As Long)
            _Zona_Orden = valor
        End Set
    End Property
    Public Property Zona_Fec_Actualizacion() As Date
        Get
            Return _Zona_Fec_Actualizacion
        End Get
        Set(ByVal valor As Date)
            _Zona_Fec_Actualizacion = valor
        End Set
    End Property
    Public Property Cadena() As Integer
        Get
            Return _Cadena
        End Get
        Set(ByVal valor As Integer)
            _Cadena = valor
        End Set
    End Property


#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Zeroes the ids, Zona_Orden and Cadena, and sets the update date to 1900-01-01 from the
    ''' string "1900/01/01" by implicit conversion. Suc_Nombre is left as it was.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Suc_id = 0
        _CC_Id = 0
        _Zona_id = 0
        _Zona_Orden = 0
        _Zona_Fec_Actualizacion = "1900/01/01"
        _Cadena = 0


    End Sub

#End Region

End Class

End Namespace
