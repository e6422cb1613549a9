' Holds one TRegCotizacionDetalle record in Col for the TManagerTable contract, on the connection
' given to the constructor. No method here queries the database: ListKey always answers False and
' GetNext_Identity always answers 1.
Imports System.Management.Instrumentation
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TCotizacionDetalle
    Inherits TManagerTable

    ''' <summary>
    ''' Starts as a new instance, so Col can be read before any caller assigns it.
    ''' </summary>
    Private _Cols As New TRegCotizacionDetalle

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegCotizacionDetalle
        Set(value As TRegCotizacionDetalle)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    Public Overrides Function Insert() As Boolean


    End Function

    Public Overrides Function Modify() As Boolean


    End Function

    Public Overrides Function Remove() As Boolean


    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean


    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


End Class
