' Carries one row pairing an Autorizador_Id with a Suc_Id, with its update date, CodigoInterno
' text and Activacion flag, plus Auto_Nombre and Suc_Nombre strings kept beside the ids.
' Properties only store and return values.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorServicioXSucursal
    Private _Emp_Id As Integer
    Private _Autorizador_Id As Integer
    Private _Suc_Id As Integer
    Private _Fec_Actualizacion As Date
    Private _CodigoInterno As String
    ''' <summary>
    ''' Activacion is a Boolean, so unlike the String Estado fields in other classes it has only two
    ''' states, and it defaults to False.
    ''' </summary>
    Private _Activacion As Boolean

    ''' <summary>
    ''' Auto_Nombre and Suc_Nombre are not derived from the ids: changing Autorizador_Id or Suc_Id
    ''' leaves them holding whatever names were set before.
    ''' </summary>
    Private _Auto_Nombre As String
    Private _Suc_Nombre As String

    Public Property Auto_Nombre As String
        Get
            Return _Auto_Nombre
        End Get
        Set(value As String)
            _Auto_Nombre = value
        End Set
    End Property

    Public Property Suc_Nombre As String
        Get
            Return _Suc_Nombre
        End Get
        Set(value As String)
            _Suc_Nombre = value
        End Set
    End Property

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Autorizador_Id As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            _Autorizador_Id = value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    Public Property CodigoInterno As String
        Get
            Return _CodigoInterno
        End Get
        Set(value As String)
            _CodigoInterno = value
        End Set
    End Property

    Public Property Activacion As Boolean
        Get
            Return _Activacion
        End Get
        Set(value As Boolean)
            _Activacion = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all eight fields, the two names included. Activacion starts False, and
    ''' Fec_Actualizacion takes the fixed 1900 date through an implicit String-to-Date conversion,
    ''' as in the sibling classes.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Autorizador_Id = 0
        _Suc_Id = 0
        _Fec_Actualizacion = "1900/01/01"
        _CodigoInterno = String.Empty
        _Activacion = False
        _Auto_Nombre = String.Empty
        _Suc_Nombre = String.Empty
    End Sub
End Class
End Namespace
