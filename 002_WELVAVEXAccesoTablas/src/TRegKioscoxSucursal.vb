' Holds a Kiosco_Id with an Emp_Id, a single Suc_Id and, separately, a List(Of Integer) and a
' Lista string, as plain properties.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports System.Collections.Generic

Namespace WELVAVEX.AccesoTablas
Public Class TRegKioscoxSucursal
    Private _Kiosco_Id As Integer
    ''' <summary>
    ''' Emp_Id is exposed as Integer but held in this String field. Each set stores the number's
    ''' text, and each get converts it back through VB's implicit conversion.
    ''' </summary>
    Private _Emp_Id As String
    Private _Suc_Id As Integer
    ''' <summary>
    ''' The list property hands out and takes the same List object, so changes made through one
    ''' reference are seen by every holder of this instance.
    ''' </summary>
    Private _Lista_Suc As List(Of Integer)
    Private _Lista As String

    Public Property Kiosco_Id As Integer
        Get
            Return _Kiosco_Id
        End Get
        Set(ByVal value As Integer)
            _Kiosco_Id = value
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

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Lista_Suc As List(Of Integer)
        Get
            Return _Lista_Suc
        End Get
        Set(ByVal value As List(Of Integer))
            _Lista_Suc = value
        End Set
    End Property

    Public Property Lista As String
        Get
            Return _Lista
        End Get
        Set(ByVal value As String)
            _Lista = value
        End Set
    End Property


    ''' <summary>
    ''' Lista_Suc and Lista are not reset, so on a new instance both stay Nothing. The 0 given to
    ''' _Emp_Id is stored as the text "0".
    ''' </summary>
    Public Sub Initialize()
        _Kiosco_Id = 0
        _Emp_Id = 0
        _Suc_Id = 0
    End Sub
End Class
End Namespace
