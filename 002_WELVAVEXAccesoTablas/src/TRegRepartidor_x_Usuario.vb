' Holds one link record between a delivery person and a user, scoped by company and call-center
' ids, with an update date. Each field is exposed through a read/write property that passes the
' value through. Initialize resets all five fields so the instance can be reused.
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegRepartidor_x_Usuario

#Region " Atributos "

    Private _Emp_id As Integer
    Private _CC_Id As Integer
    Private _Repartidor_Id As Long
    Private _Fec_Actualizacion As Date
    Private _Usuario_Id As Integer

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
    Public Property CC_Id() As Integer
        Get
            Return _CC_Id
        End Get
        Set(ByVal valor As Integer)
            _CC_Id = valor
        End Set
    End Property
    Public Property Repartidor_Id() As Long
        Get
            Return _Repartidor_Id
        End Get
        Set(ByVal valor As Long)
            _Repartidor_Id = valor
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal valor As Date)
            _Fec_Actualizacion = valor
        End Set
    End Property
    ''' <summary>
    ''' The property is Long but the field is Integer, so the setter narrows implicitly. A value
    ''' above 2,147,483,647 throws OverflowException rather than being truncated.
    ''' </summary>
    Public Property Usuario_Id() As Long
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal valor As Long)
            _Usuario_Id = valor
        End Set
    End Property

#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Sets the three ids and the user id to 0, and the date to 1900-01-01 through an implicit
    ''' string-to-Date conversion that needs Option Strict Off.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _CC_Id = 0
        _Repartidor_Id = 0
        _Fec_Actualizacion = "1900/01/01"
        _Usuario_Id = 0

    End Sub

#End Region

End Class

End Namespace
