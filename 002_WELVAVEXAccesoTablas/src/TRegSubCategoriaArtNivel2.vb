' Holds one row identified by a chain of ids running from Emp_Id down to SubCategoria2_Id, with
' its Nombre, Usuario_Id and update date, as plain get/set properties. Nothing here checks that
' the chain is consistent, for example that SubCategoria_Id belongs to Categoria_Id.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegSubCategoriaArtNivel2
    Private _Emp_Id As Integer
    Private _Categoria_Id As Integer
    Private _SubCategoria_Id As Integer
    ''' <summary>
    ''' SubCategoria2_Id can be set while the ids above it are still 0; the class accepts any
    ''' combination.
    ''' </summary>
    Private _SubCategoria2_Id As Integer
    Private _Nombre As String
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Categoria_Id As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(ByVal value As Integer)
            _Categoria_Id = value
        End Set
    End Property

    Public Property SubCategoria_Id As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(ByVal value As Integer)
            _SubCategoria_Id = value
        End Set
    End Property

    Public Property SubCategoria2_Id As Integer
        Get
            Return _SubCategoria2_Id
        End Get
        Set(ByVal value As Integer)
            _SubCategoria2_Id = value
        End Set
    End Property

    Public Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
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

    Public Sub Initialize()
        _Emp_Id = 0
        _Categoria_Id = 0
        _SubCategoria_Id = 0
        _SubCategoria2_Id = 0
        _Nombre = ""
        ' The String literal becomes a Date through implicit conversion, which needs Option Strict
        ' Off. It gives a fixed day in 1900 instead of Date's default of year 1.
        _Fec_Actualizacion = "1900/01/01"
        _Usuario_Id = 0
    End Sub
End Class
End Namespace
