' Appends tracking rows for a delivery driver to Exp_Entrega_Repartidor_tracking. The caller fills
' the record through Col and then calls Insert, which writes one new row per call and stamps it
' with the application's current local time.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TExp_Entrega_Repartidor_Tracking
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Tracking = New WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Tracking()
    Public Property Col() As WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Tracking
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegExp_Entrega_Repartidor_Tracking)
            Me._Cols = value
        End Set
    End Property

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Each call inserts a new row and never updates an earlier one, so repeated calls build a
    ''' sequence of positions. The Estatus column takes the record's Entrega_Estado field. On
    ''' failure the error is logged under "Insert", kept in _MsgError, and False is returned.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(Me._Transaccion.Conexion)

            Sql.Table = "Exp_Entrega_Repartidor_tracking"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_id))
            Sql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Sql.Into("Repartidor_Id", New TValue(_Cols.Repartidor_Id))
            Sql.Into("Orden_Id", New TValue(_Cols.Orden_Id))
            Sql.Into("Eco_Venta_Id", New TValue(_Cols.Eco_Venta_Id))
            Sql.Into("Estatus", New TValue(_Cols.Entrega_Estado))
            Sql.Into("Longitud", New TValue(_Cols.Entrega_Longitud))
            Sql.Into("Latitud", New TValue(_Cols.Entrega_Latitud))
            Sql.Into("Fecha_Actualizacion", New TValue(DateTime.Now))

            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
