' Holds one delivery-person record as a plain mutable object. Its fields include company and
' call-center ids, its own Long id, name, status, a last-order date, a consecutive, a branch id,
' an update date, a user id and an instance id text. Every field has a read/write property that
' stores and returns the value unchanged. Two properties are typed Long over Integer fields, and
' Initialize resets all eleven fields for reuse.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegRepartidor

#Region " Atributos "

    Private _Emp_id As Integer
    Private _CC_Id As Integer
    Private _Repartidor_Id As Long
    Private _Nombre As String
    Private _Estatus As String
    Private _Ultima_Orden As Date
    Private _Consecutivo As Long
    ''' <summary>
    ''' Stored as Integer although the Suc_Id property that exposes it is typed Long.
    ''' </summary>
    Private _Suc_Id As Integer
    Private _Fec_Actualizacion As Date
    Private _Usuario_Id As Integer
    Private _Repartidor_Instanceid As String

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
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal valor As String)
            _Nombre = valor
        End Set
    End Property
    Public Property Estatus() As String
        Get
            Return _Estatus
        End Get
        Set(ByVal valor As String)
            _Estatus = valor
        End Set
    End Property
    Public Property Ultima_Orden() As Date
        Get
            Return _Ultima_Orden
        End Get
        Set(ByVal valor As Date)
            _Ultima_Orden = valor
        End Set
    End Property
    Public Property Consecutivo() As Long
        Get
            Return _Consecutivo
        End Get
        Set(ByVal valor As Long)
            _Consecutivo = valor
        End Set
    End Property
    ''' <summary>
    ''' Takes and returns Long but stores into an Integer field through an implicit narrowing
    ''' allowed by Option Strict Off. A value such as 3000000000 raises OverflowException at
    ''' assignment, while any value in Integer range round-trips unchanged.
    ''' </summary>
    Public Property Suc_Id() As Long
        Get
            Return _Suc_Id
        End Get
        Set(ByVal valor As Long)
            _Suc_Id = valor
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
    ''' Same Long-over-Integer pattern as Suc_Id. Assigning a value outside -2,147,483,648 to
    ''' 2,147,483,647 throws OverflowException instead of being stored.
    ''' </summary>
    Public Property Usuario_Id() As Long
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal valor As Long)
            _Usuario_Id = valor
        End Set
    End Property
    Public Property Repartidor_Instanceid() As String
        Get
            Return _Repartidor_Instanceid
        End Get
        Set(ByVal valor As String)
            _Repartidor_Instanceid = valor
        End Set
    End Property

#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Resets every field: ids and counters to 0, text to empty strings, and both dates to
    ''' 1900-01-01 parsed from the slash form "1900/01/01". That conversion from string to Date
    ''' happens implicitly at run time.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _CC_Id = 0
        _Repartidor_Id = 0
        _Nombre = ""
        _Estatus = ""
        ' Gives the last-order date the fixed value 1900-01-01 00:00:00 rather than Date's default
        ' of 1 January 0001, so a comparison against that exact date detects a reset record.
        _Ultima_Orden = "1900/01/01"
        _Consecutivo = 0
        _Fec_Actualizacion = "1900/01/01"
        _Suc_Id = 0
        _Usuario_Id = 0
        _Repartidor_Instanceid = ""


    End Sub

#End Region

End Class

End Namespace
