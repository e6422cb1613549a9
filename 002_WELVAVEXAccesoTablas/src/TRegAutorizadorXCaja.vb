' Carries one row tying an Autorizador_Id to a Suc_id and Caja_id, with the AxC_Caja_Codigo,
' Operacion_Id and AxC_Caja_Terminal text, as plain get/set properties. No property checks or
' converts its value.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorXCaja
    Private _Emp_Id As Integer
    Private _Autorizador_Id As Integer
    Private _Suc_id As Integer
    ''' <summary>
    ''' Suc_id and Caja_id are stored side by side, and nothing checks that they belong together.
    ''' </summary>
    Private _Caja_id As Integer
    Private _AxC_Caja_Codigo As String
    ''' <summary>
    ''' Operacion_Id is a String despite its Id suffix, unlike the Integer ids above. It can hold
    ''' non-numeric codes, and any comparison with it is a text comparison, so "10" and "010"
    ''' differ.
    ''' </summary>
    Private _Operacion_Id As String
    Private _AxC_Caja_Terminal As String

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

    Public Property Suc_id As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Caja_id As Integer
        Get
            Return _Caja_id
        End Get
        Set(ByVal value As Integer)
            _Caja_id = value
        End Set
    End Property

    Public Property AxC_Caja_Codigo As String
        Get
            Return _AxC_Caja_Codigo
        End Get
        Set(ByVal value As String)
            _AxC_Caja_Codigo = value
        End Set
    End Property

    Public Property Operacion_Id As String
        Get
            Return _Operacion_Id
        End Get
        Set(ByVal value As String)
            _Operacion_Id = value
        End Set
    End Property

    Public Property AxC_Caja_Terminal As String
        Get
            Return _AxC_Caja_Terminal
        End Get
        Set(ByVal value As String)
            _AxC_Caja_Terminal = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all seven fields. The three text fields go to String.Empty, so after this call no
    ''' property returns Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Autorizador_Id = 0
        _Suc_id = 0
        _Caja_id = 0
        _AxC_Caja_Codigo = String.Empty
        _Operacion_Id = String.Empty
        _AxC_Caja_Terminal = String.Empty

    End Sub

End Class
End Namespace
