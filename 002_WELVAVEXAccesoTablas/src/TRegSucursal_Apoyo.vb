' Holds one record of a branch assigned to a zone within a company as three Integer ids. Each id
' is exposed through a pass-through property, and Initialize sets all three to 0.
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegSucursal_Apoyo

#Region " Atributos "

    Private _Emp_id As Integer
    Private _Zona_id As Integer
    Private _Suc_id As Integer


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
    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal valor As Integer)
            _Suc_id = valor
        End Set
    End Property


#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Zeroes the three ids. With no text or date fields, nothing else needs resetting.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Zona_id = 0
        _Suc_id = 0


    End Sub

#End Region

End Class

End Namespace
