' Carries the key of one import record: an Integer company id and a Long import id. Initialize
' returns both to 0 so a reused instance starts empty.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioArticuloImportacioncosto

#Region "Variables Locales"

    Private _Emp_Id As Integer
    Private _Articulo_Importacion_id As Long

#End Region

#Region "Propiedades"
    Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Property Articulo_Importacion_id() As Long
        Get
            Return _Articulo_Importacion_id
        End Get
        Set(ByVal value As Long)
            _Articulo_Importacion_id = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Both keys become 0, so callers must set them again before the record is used.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Articulo_Importacion_id = 0

    End Sub

End Class
End Namespace
