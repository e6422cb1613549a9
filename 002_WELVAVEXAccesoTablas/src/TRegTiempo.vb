' Holds one timing record keyed by company and a text status id, with a name, two Date values
' named Maximo and Cambio, and an update date. Each field is exposed through a read/write property
' that passes values through. Initialize resets all fields except the update date.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegTiempo

#Region " Atributos "

    Private _Emp_id As Integer
    Private _Estatus_Id As String
    Private _Nombre As String
    ''' <summary>
    ''' Maximo and Cambio are full Date values, not durations, so any time limits they carry sit in
    ''' their date and time parts.
    ''' </summary>
    Private _Maximo As Date
    Private _Cambio As Date
    ''' <summary>
    ''' Reached only through the property Fec_Actializacion. Initialize leaves it unchanged, so a
    ''' new instance reads 1 January 0001 and a reused one keeps its previous value.
    ''' </summary>
    Private _Fec_Actualizacion As Date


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
    Public Property Estatus_Id() As String
        Get
            Return _Estatus_Id
        End Get
        Set(ByVal valor As String)
            _Estatus_Id = valor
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
    Public Property Maximo() As Date
        Get
            Return _Maximo
        End Get
        Set(ByVal valor As Date)
            _Maximo = valor
        End Set
    End Property
    Public Property Cambio() As Date
        Get
            Return _Cambio
        End Get
        Set(ByVal valor As Date)
            _Cambio = valor
        End Set
    End Property
    Public Property Fec_Actializacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal valor As Date)
            _Fec_Actualizacion = valor
        End Set
    End Property

#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Zeroes the company id, empties the two text fields, and sets Maximo and Cambio to 1900-01-01
    ''' 00:00:00 via implicit string-to-Date conversion.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Estatus_Id = ""
        _Nombre = ""
        _Maximo = "1900/01/01"
        _Cambio = "1900/01/01"

    End Sub

#End Region

End Class

End Namespace
