' Carries one detail row that pairs an Articulo_Id and Articulo_Nombre with a Sustituto_Id,
' Sustituto_Nombre and Sustituto_Tipo, as plain properties with no checks. Articulo_Id is held as
' text, not as a number, so leading zeros or letters are kept exactly as given. Initialize
' prepares a blank row for reuse.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloSustitutoDetalle
    Private _Emp_Id As Integer
    Private _Sustituto_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Sustituto_Nombre As String
    Private _Sustituto_Tipo As String

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Sustituto_Id As Integer
        Get
            Return _Sustituto_Id
        End Get
        Set(ByVal value As Integer)
            _Sustituto_Id = value
        End Set
    End Property

    Public Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Articulo_Nombre As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal value As String)
            _Articulo_Nombre = value
        End Set
    End Property
    Public Property Sustituto_Nombre As String
        Get
            Return _Sustituto_Nombre
        End Get
        Set(value As String)
            _Sustituto_Nombre = value
        End Set
    End Property

    Public Property Sustituto_Tipo As String
        Get
            Return _Sustituto_Tipo
        End Get
        Set(value As String)
            _Sustituto_Tipo = value
        End Set
    End Property


    ''' <summary>
    ''' Sustituto_Tipo starts at "ST" rather than empty, so a row filled only by Initialize already
    ''' carries that type. Sustituto_Nombre is not reset here: a reused instance keeps the name left
    ''' from its previous row, and a new one keeps Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Sustituto_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Sustituto_Tipo = "ST"
    End Sub
End Class
End Namespace
