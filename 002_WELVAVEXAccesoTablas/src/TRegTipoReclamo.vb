' Holds one complaint-type record: company id, a Long type id, name and update date. Each field is
' exposed through a pass-through property, and Initialize resets all four.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegTipoReclamo

#Region " Atributos "

    Private _Emp_id As Integer
    ''' <summary>
    ''' Long, so type ids above 2,147,483,647 are accepted, unlike the Integer company id.
    ''' </summary>
    Private _Tipo_id As Long
    Private _Nombre As String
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
    Public Property Tipo_id() As Long
        Get
            Return _Tipo_id
        End Get
        Set(ByVal valor As Long)
            _Tipo_id = valor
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

    Public Property Fec_Actualizacion() As Date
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
    ''' Resets all four fields. The date becomes 1900-01-01 from "1900/01/01" through implicit
    ''' conversion, which compiles only with Option Strict Off.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Tipo_id = 0
        _Nombre = ""
        _Fec_Actualizacion = "1900/01/01"

    End Sub

#End Region

End Class

End Namespace
