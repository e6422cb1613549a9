' Carries one activation record: Emp_Id, CF_Id, a card id, a description, an activation date, a
' Desde and Hasta pair of 64-bit numbers, and an update date. Properties only store and return
' their fields. Initialize resets them; with no constructor, fields keep language defaults until
' it is called.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient



Namespace WELVAVEX.AccesoTablas
Public Class TRegCFTarjetaActiva

#Region "Variables Locales para las Propiedades"
    Private _Emp_Id As Int32
    Private _CF_Id As Int32
    Private _CF_Tarjeta_Id As String
    Private _Descripcion As String
    Private _Fecha_Activacion As Date
    ''' <summary>
    ''' Desde and Hasta are stored independently; nothing here checks that Desde is not greater than
    ''' Hasta.
    ''' </summary>
    Private _Desde As Int64
    Private _Hasta As Int64
    Private _Fec_Actualizacion As Date

#End Region

#Region "Propiedades"
    Property Emp_Id() As Int32
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Property CF_Id() As Int32
        Get
            CF_Id = _CF_Id
        End Get
        Set(ByVal value As Int32)
            _CF_Id = value
        End Set
    End Property

    Property CF_Tarjeta_Id() As String
        Get
            CF_Tarjeta_Id = _CF_Tarjeta_Id
        End Get
        Set(ByVal value As String)
            _CF_Tarjeta_Id = value
        End Set
    End Property

    Property Descripcion() As String
        Get
            Descripcion = _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Property Fecha_Activacion() As Date
        Get
            Fecha_Activacion = _Fecha_Activacion
        End Get
        Set(ByVal value As Date)
            _Fecha_Activacion = value
        End Set
    End Property

    Property Desde() As Long
        Get
            Desde = _Desde
        End Get
        Set(ByVal value As Long)
            _Desde = value
        End Set
    End Property

    Property Hasta() As Long
        Get
            Hasta = _Hasta
        End Get
        Set(ByVal value As Long)
            _Hasta = value
        End Set
    End Property

    Property Fec_Actualizacion() As Date
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

#End Region

#Region "Funciones Generales"
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._CF_Id = 0
        ' The integer 0 is implicitly converted to the string "0", so after Initialize
        ' CF_Tarjeta_Id reads "0" rather than an empty string like Descripcion.
        Me._CF_Tarjeta_Id = 0
        Me._Descripcion = ""
        ' Both dates receive the same placeholder literal, parsed into a Date under the current
        ' culture.
        Me._Fecha_Activacion = "1900/01/01"
        Me._Desde = 0
        Me._Hasta = 0
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub
#End Region

End Class
End Namespace
