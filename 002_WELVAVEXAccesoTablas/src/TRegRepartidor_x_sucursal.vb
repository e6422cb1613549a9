' Holds one link record between a delivery person and a branch within a company as three Integer
' ids. Each id has a pass-through read/write property, and Initialize sets all three back to 0.
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegRepartidor_x_sucursal

#Region " Atributos "

    Private _Emp_id As Integer
    ''' <summary>
    ''' Held as Integer, so this record accepts delivery-person ids only within -2,147,483,648 to
    ''' 2,147,483,647.
    ''' </summary>
    Private _Repartidor_id As Integer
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
    Public Property Repartidor_id() As Integer
        Get
            Return _Repartidor_id
        End Get
        Set(ByVal valor As Integer)
            _Repartidor_id = valor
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
    ''' Zeroes all three ids. There are no text or date fields here, so no placeholder values are
    ''' needed.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Repartidor_id = 0
        _Suc_id = 0


    End Sub

#End Region

End Class

End Namespace
