Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

' The invoice's e-wallet work that part 015 (TSincronizacion, TLealtad) asks for: the payments of a
' closed invoice and the accrual log (Monedero_Bitacora_Acum) that TSincronizacion later marks
' applied or failed.
Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' Loads the payments of the closed invoice of the given key into Data, as table "FormaPago"
    ''' (the columns Cargar_Forma_Pago gives). False when the query fails.
    ''' </summary>
    Public Function Consultar_Formas_Pago(ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As Boolean
        Dim vFormaPago As DataTable = Nothing
        _Cols.Emp_Id = pEmp_Id
        _Cols.TipoDoc_id = pTipoDoc_Id
        _Cols.Suc_Id = pSuc_Id
        _Cols.Caja_Id = pCaja_Id
        _Cols.Factura_Id = pFactura_Id
        If Not Cargar_Forma_Pago(True, vFormaPago) Then Return False
        _Data = New DataSet
        _Data.Tables.Add(vFormaPago)
        Return True
    End Function

    ''' <summary>
    ''' Logs the invoice in Col for e-wallet accrual: a Monedero_Bitacora_Acum row in state 0 with no
    ''' attempt yet. False with _MsgError set when the insert fails.
    ''' </summary>
    Public Function Insertar_Bitacora_Monedero_Acum() As Boolean
        Try
            Dim vMaximo As New TQuery(_Transaccion.Conexion)
            Dim vBitacora_Id As Long = 1
            vMaximo.Selected(New TMax(New TField("A", "Bitacora_Id"), "Maximo"))
            vMaximo.From(New TFrom("Monedero_Bitacora_Acum", "A", True))
            If Not vMaximo.Open Then Throw New Exception(vMaximo.MSG_Error)
            If Not IsDBNull(vMaximo.Data.Rows(0)("Maximo")) Then vBitacora_Id = vMaximo.Data.Rows(0)("Maximo") + 1

            Dim vInsert As New TInsert(_Transaccion.Conexion)
            vInsert.Table = "Monedero_Bitacora_Acum"
            vInsert.Into("Bitacora_Id", New TValue(vBitacora_Id))
            vInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            vInsert.Into("TipoDoc_Id", New TValue(CInt(_Cols.TipoDoc_id)))
            vInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            vInsert.Into("Caja_Id", New TValue(_Cols.Caja_Id))
            vInsert.Into("Factura_Id", New TValue(_Cols.Factura_Id))
            vInsert.Into("Bitacora_Fecha", New TValue(Now))
            vInsert.Into("Bitacora_Estado", New TValue(0))
            vInsert.Into("Bitacora_Num_Intentos", New TValue(0))
            If Not vInsert.Execute Then Throw New Exception(vInsert.MSG_Error)
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Insertar_Bitacora_Monedero_Acum")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class

Partial Public Class TDevolucion
    Inherits TManagerTable

    ''' <summary>
    ''' True when the invoice a return refers to was paid, in part, with the e-wallet
    ''' (TTipo_FormasPago.Monedero); False when not or when the query fails.
    ''' </summary>
    Public Function Devuelve_FP_Monedero(ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As Boolean
        Try
            Dim vQuery As New TQuery(_Transaccion.Conexion)
            vQuery.Selected(New TField("A", "Tipo_Id"))
            vQuery.From(New TFrom("Factura_Forma_Pago", "A", True))
            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            vQuery.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
            vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            vQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            vQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))
            vQuery.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(CInt(TTipo_FormasPago.Monedero)))
            If Not vQuery.Open Then
                _MsgError = vQuery.MSG_Error
                Return False
            End If
            Return vQuery.RowCount > 0
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Devuelve_FP_Monedero")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
