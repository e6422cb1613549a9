' A plain data record for a delivery zone. Each property passes straight through to its private
' field with no validation, and Initialize returns every field to a known empty state so one
' instance can be refilled.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

''' <summary>
''' Delivery zone: id and name within a company, plus the branch id kept in Suc_id_Despacho.
''' </summary>
Public Class TRegZona_Entrega

#Region " Atributos "

    Private _Emp_id As Integer
    Private _Zona_id As Integer
    ''' <summary>
    ''' This is Nothing on a new instance until Initialize runs, so callers reading Nombre before
    ''' Initialize or the setter must allow for Nothing rather than an empty string.
    ''' </summary>
    Private _Nombre As String
    Private _Suc_id_Despacho As Integer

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
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal valor As String)
            _Nombre = valor
        End Set
    End Property
    Public Property Suc_id_Despacho() As Integer
        Get
            Return _Suc_id_Despacho
        End Get
        Set(ByVal valor As Integer)
            _Suc_id_Despacho = valor
        End Set
    End Property
#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Resets the ids to 0 and the name to "".
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Zona_id = 0
        _Nombre = ""
        ' This is reset along with the other ids, so after this call all four fields hold 0 or an
        ' empty string.
        _Suc_id_Despacho = 0

    End Sub

#End Region

End Class

End Namespace
