' Carries one activation record: Emp_id, MonederoAct_id, a description, an Ingreso date, a Desde
' and Hasta pair of Int32 numbers, and an update date. Properties only store and return their
' fields. Initialize resets them, which matters because the class has no constructor.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient



Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoTarjetaActiva

#Region "Variables Locales para las Propiedades"
    Private _Emp_id As Int32
    Private _MonederoAct_id As Int32
    Private _Desc As String
    Private _Ingreso As Date
    ''' <summary>
    ''' Desde and Hasta are Int32 here but Int64 in TRegCFTarjetaActiva, so values above
    ''' 2,147,483,647 throw OverflowException when copied into this class.
    ''' </summary>
    Private _Desde As Int32
    Private _Hasta As Int32
    Private _Fec_Actualizacion As Date
#End Region

#Region "Propiedades"
    Property Emp_id() As Int32
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal value As Int32)
            _Emp_id = value
        End Set
    End Property
    Property MonederoAct_id() As Int32
        Get
            MonederoAct_id = _MonederoAct_id
        End Get
        Set(ByVal value As Int32)
            _MonederoAct_id = value
        End Set
    End Property
    Property Desc() As String
        Get
            Desc = _Desc
        End Get
        Set(ByVal value As String)
            _Desc = value
        End Set
    End Property
    Property Ingreso() As Date
        Get
            Ingreso = _Ingreso
        End Get
        Set(ByVal value As Date)
            _Ingreso = value
        End Set
    End Property
    Property Desde() As Int32
        Get
            Desde = _Desde
        End Get
        Set(ByVal value As Int32)
            _Desde = value
        End Set
    End Property
    Property Hasta() As Int32
        Get
            Hasta = _Hasta
        End Get
        Set(ByVal value As Int32)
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
        Me._Emp_id = 0
        Me._MonederoAct_id = 0
        Me._Desc = ""
        ' Ingreso and Fec_Actualizacion both receive the placeholder literal, converted to Date
        ' under the current culture.
        Me._Ingreso = "1900/01/01"
        Me._Desde = 0
        Me._Hasta = 0
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub
#End Region

End Class
End Namespace
