' Appends one row to Monedero_WS_Bitacora, copying all thirteen columns, dates included, from the
' record exposed by Col. The record must be filled before Insert is called. The write uses the
' base class's _Transaccion.Conexion.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TMonederoWSBitacora
	Inherits WELVAVEX.AccesoTablas.TManagerTable


	Dim _Cols As New WELVAVEX.AccesoTablas.TRegMonederoWSBitacora

	Public Sub New(ByVal pConexion As Acceso_Generico)
		MyBase.New(pConexion)
	End Sub

	Public Property Col() As WELVAVEX.AccesoTablas.TRegMonederoWSBitacora
		Get
			Return _Cols
		End Get
		Set(ByVal value As WELVAVEX.AccesoTablas.TRegMonederoWSBitacora)
			_Cols = value
		End Set
	End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim _Insert As New TInsert(_Transaccion.Conexion)
            _Insert.Table = "Monedero_WS_Bitacora"

			_Insert.Into("Emp_Id", _Cols.Emp_Id)
			_Insert.Into("TipoDoc_id", _Cols.TipoDoc_id)
			_Insert.Into("Suc_Id", _Cols.Suc_Id)
			_Insert.Into("Caja_Id", _Cols.Caja_Id)
			_Insert.Into("Documento_Id", _Cols.Documento_Id)
			_Insert.Into("Documento_Tipo", _Cols.Documento_Tipo)
			_Insert.Into("Detalle_Id", _Cols.Detalle_Id)
			_Insert.Into("MonederoTarj_id", _Cols.MonederoTarj_id)
			_Insert.Into("Monedero_WS_Fecha", _Cols.Monedero_WS_Fecha)
			_Insert.Into("Monedero_WS_Consecutivo", _Cols.Monedero_WS_Consecutivo)
			_Insert.Into("Monedero_WS_Estado", _Cols.Monedero_WS_Estado)
			_Insert.Into("Monedero_WS_Respuesta_Fecha", _Cols.Monedero_WS_Respuesta_Fecha)
			_Insert.Into("Monedero_WS_Respuesta", _Cols.Monedero_WS_Respuesta)

            ' A failed insert is turned into an exception so that one catch handles both paths.
            ' The text that Save_Msg and _MsgError receive is this fixed message, not
            ' _Insert.MSG_Error.
            If Not _Insert.Execute Then
                Throw New Exception("Error al Insertar Monedero_WS_Bitacora")
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
