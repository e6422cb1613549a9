' Saves a local receipt and its child rows: header, detail lines, discounts, taxes, Datamatrix
' lots, and links to entry counts. Each public operation opens one transaction on _Transaccion and
' calls private helpers in a fixed order. A helper that fails returns False and leaves its text in
' _MsgError; the caller rethrows that text, so one catch logs it, rolls back and returns False.
' Every helper builds its keys from the header record in _Cols, so _Cols must hold the key first.
' Insert_Linea fills it from the Detalle table, Modify from Encabezado, Boleta_Local_Borrar_Linea
' from its arguments, and Remove uses it as already set.
Imports System.Data.Common

Partial Public Class TBoletaLocal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private Const _TipoDiferencia As String = "LOCAL"

    Private _Pedido_Id As Integer

    Private _ParamEmpresa As WELVAVEX.AccesoTablas.TRegParamEmpresa

    Private _Moneda_Tipo_Cambio As WELVAVEX.Catalogos.TMonedaCambio

    ''' <summary>
    ''' Header record holding Emp_Id, Suc_Id, Bodega_Id and Boleta_Id. The insert, update and delete
    ''' helpers use these as key values or WHERE filters. It is exposed through the singular
    ''' property Col.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegBoletaLocal

    ''' <summary>
    ''' Detail record exposed as Cols. Insertar_Detalle_Linea writes each new Detalle_Id here before
    ''' inserting that row.
    ''' </summary>
    Private _ColsDetalle As New WELVAVEX.AccesoTablas.TRegBoletaLocalDetalle

    Private _ColsDetalleLote As New AccesoTablas.TRegBoletaLocalDetalleLote

    Private _Boleta_Estado As String

    Private _Modificar_x_Calculo As Boolean = False

    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Col (singular) returns the header record, while Cols below returns the detail record.
    ''' Assigning one where the other is meant will not compile because their types differ.
    ''' </summary>
    Public Property Col As WELVAVEX.AccesoTablas.TRegBoletaLocal
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegBoletaLocal)
            _Cols = value
        End Set
    End Property

    Public Property Cols As WELVAVEX.AccesoTablas.TRegBoletaLocalDetalle
        Get
            Return _ColsDetalle
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegBoletaLocalDetalle)
            _ColsDetalle = value
        End Set
    End Property

    Public Property Cols_Lote As AccesoTablas.TRegBoletaLocalDetalleLote
        Get
            Return _ColsDetalleLote
        End Get
        Set(value As AccesoTablas.TRegBoletaLocalDetalleLote)
            _ColsDetalleLote = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the header, then detail, discounts and taxes, then the optional count and lot steps,
    ''' all in one transaction. Any failed step rolls back every row written before it.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            _Transaccion.BeginTransaction()

            If Not Insertar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If

            ' Counts are updated only when the caller has loaded a Conteos table with at least one
            ' row. A missing or empty table skips the step without error.
            If _Data.Tables.Contains("Conteos") AndAlso _Data.Tables("Conteos").Rows.Count >= 1 Then
                If Not Update_Conteos_Detalle(TConteoEntrada.Tipo_Conteo.Local) Then
                    Throw New Exception(_MsgError)
                End If

            End If

            ' Lot rows are written only for a non-empty Datamatrix table, and only after the
            ' detail rows they belong to exist.
            If _Data.Tables.Contains("Datamatrix") AndAlso _Data.Tables("Datamatrix").Rows.Count >= 1 Then
                If Not Insertar_Detalle_Lotes(False) Then
                    Throw New Exception(_MsgError)
                End If
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            ' The helper's message is logged and kept in _MsgError before rollback, so callers can
            ' read why the insert returned False.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces one article's line on an existing receipt. The header key comes from the Detalle
    ''' table, the old line is deleted, then detail, discount and tax rows are written again and the
    ''' header is updated, all in one transaction.
    ''' </summary>
    Public Function Insert_Linea() As Boolean
        Try

            Dim lrw As DataRow
            Dim loTipoCambio As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
            Dim lTipoCambio As Double

            ' Runs before the transaction opens. Insertar_Detalle_Linea later reads _ParamEmpresa
            ' and _Moneda_Tipo_Cambio to fill the dollar columns.
            Cargar_Moneda()

            ' The header key comes from the first Detalle row. An empty Detalle table raises here,
            ' before any database change, and the catch returns False.
            lrw = _Data.Tables("Detalle").Rows(0)
            _Cols.Emp_Id = lrw!Emp_Id
            _Cols.Suc_Id = lrw!Suc_Id
            _Cols.Bodega_Id = lrw!Bodega_Id
            _Cols.Boleta_Id = CLng(lrw!Boleta_Id)

            Dim Articulo_Id As String = String.Empty

            ' After the loop Articulo_Id holds the last row's article. With rows for articles A
            ' then B, only B's existing line is removed below.
            For Each lrw In _Data.Tables("Detalle").Rows
                Articulo_Id = lrw!Articulo_Id
            Next

            _Transaccion.BeginTransaction()
            ' Removing the old line first, inside the same transaction as the rewrite, means a
            ' failure in any later step also restores the removed line.
            If Not Remove_Linea(Articulo_Id) Then
                Throw New Exception(_MsgError)
            End If


            If Not Insertar_Detalle_Linea() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Descuentos_Linea() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Impuestos_Linea() Then
                Throw New Exception(_MsgError)
            End If

            ' The header is updated last, once the new detail, discount and tax rows for the line
            ' are in place.
            If Not Update_Encabezado_Linea() Then
                Throw New Exception(_MsgError)
            End If


            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens no transaction of its own and relies on the caller's. It reads the second table of
    ''' _Data by position (index 1), not by name.
    ''' </summary>
    Private Function Insertar_Detalle_Linea() As Boolean

        Try
            Dim lDetalle As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim lrwDetalle As DataRow
            Dim loTipoCambio As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)

            For Each lrwDetalle In _Data.Tables(1).Rows

                ' Each row gets a fresh Detalle_Id, which is also left in _ColsDetalle for later
                ' steps.
                _ColsDetalle.Detalle_Id = ObtieneProximoRegistro()

                lDetalle.Table = "Boleta_Local_Detalle"
                lDetalle.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                lDetalle.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
                lDetalle.Into("Bodega_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
                lDetalle.Into("Boleta_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Boleta_Id))
                lDetalle.Into("Detalle_id", New WELVAVEX.AccesoDatos.TValue(_ColsDetalle.Detalle_Id))
                lDetalle.Into("Detalle_Num_Factura", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Num_Factura))
                lDetalle.Into("Detalle_Art_Nombre", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Art_Nombre))
                lDetalle.Into("Detalle_Tipo_Linea", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Tipo_Linea))
                lDetalle.Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Articulo_Id))
                lDetalle.Into("Detalle_Fecha", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Fecha))
                lDetalle.Into("Detalle_Transito", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Transito))
                lDetalle.Into("Detalle_Bulto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Bulto))
                lDetalle.Into("Detalle_Cantidad_Pedida", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Cantidad_Pedida))
                lDetalle.Into("Detalle_Cantidad_Entrada", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Cantidad_Entrada))
                lDetalle.Into("Detalle_Cantidad_Facturada", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Cantidad_Facturada))
                lDetalle.Into("Detalle_Cantidad_Scaneo", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Cantidad_Scaneo))
                lDetalle.Into("Detalle_Bonificacion", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Bonificacion))
                lDetalle.Into("Detalle_Costo_Bruto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Costo_Bruto))
                lDetalle.Into("Detalle_Porc_Descuento", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Porc_Descuento))
                lDetalle.Into("Detalle_Descuento", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Descuento))
                lDetalle.Into("Detalle_Costo_Neto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Costo_Neto))
                lDetalle.Into("Detalle_Porc_Impuesto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Porc_Impuesto))
                lDetalle.Into("Detalle_Impuesto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Impuesto))
                lDetalle.Into("Detalle_SubTotal_Bruto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_SubTotal_Bruto))
                lDetalle.Into("Detalle_SubTotal_Neto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_SubTotal_Neto))
                lDetalle.Into("Detalle_Gasto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Gasto))
                lDetalle.Into("Detalle_Gasto_Externo", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Gasto_Externo))
                lDetalle.Into("Detalle_Total", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Total))
                lDetalle.Into("Detalle_Bonificacion_Monto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Bonificacion_Monto))
                lDetalle.Into("Detalle_Costo_Promedio_Inv", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Costo_Promedio_Inv))
                lDetalle.Into("Detalle_Ultimo_Costo_Inv", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Ultimo_Costo_Inv))
                ' Converts the row's net cost from the company's local currency to its dollar
                ' currency at the rate in _Moneda_Tipo_Cambio.Col.Monto.
                lDetalle.Into("Detalle_Costo_Neto_Dolar", New WELVAVEX.AccesoDatos.TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, lrwDetalle!Detalle_Costo_Neto)))
                lDetalle.Into("Detalle_Ultimo_Costo_Inv_Dolar", New WELVAVEX.AccesoDatos.TValue(loTipoCambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, lrwDetalle!Detalle_Ultimo_Costo_Inv)))
                ' The rate used for the dollar columns above is stored on the line alongside them.
                lDetalle.Into("Detalle_Tipo_Cambio", New WELVAVEX.AccesoDatos.TValue(_Moneda_Tipo_Cambio.Col.Monto))
                lDetalle.Into("Detalle_Factor_Unidades", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Factor_Unidades))
                lDetalle.Into("Detalle_Pedido_Esp", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Pedido_Esp))
                lDetalle.Into("Detalle_Bonifica_CalcIV", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Bonifica_CalcIV))
                lDetalle.Into("Detalle_Auditado", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Auditado))
                lDetalle.Into("Detalle_Bonifica_AfectaCosto", New WELVAVEX.AccesoDatos.TValue(lrwDetalle!Detalle_Bonifica_AfectaCosto))

                ' The same TInsert is reused for every row, so it is cleared after each successful
                ' execute. On failure the method stops at once, and rows already inserted stay
                ' until the caller rolls back.
                If lDetalle.Execute Then
                    lDetalle.Clear()
                Else
                    MENSAJES.Metodos.Save_Msg(Me, lDetalle.MSG_Error, NameOf(Insertar_Detalle))
                    _MsgError = lDetalle.MSG_Error
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes one article's line from the receipt named by the arguments and then updates the
    ''' header, in one transaction.
    ''' </summary>
    Public Function Boleta_Local_Borrar_Linea(ByVal Emp_Id As Integer, Suc_Id As Integer, Bodega_Id As Integer, Boleta_Id As Integer, Articulo_Id As String) As Boolean
        Try

            Dim loTipoCambio As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
            Dim lTipoCambio As Double

            Cargar_Moneda()

            _Cols.Emp_Id = Emp_Id
            _Cols.Suc_Id = Suc_Id
            _Cols.Bodega_Id = Bodega_Id
            _Cols.Boleta_Id = Boleta_Id

            ' Key fields are set before BeginTransaction because Remove_Linea and
            ' Update_Encabezado_Linea read them from _Cols.
            _Transaccion.BeginTransaction()

            If Not Remove_Linea(Articulo_Id) Then
                Throw New Exception(_MsgError)
            End If

            If Not Update_Encabezado_Linea() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing receipt from the Encabezado, detail and related tables in _Data. The
    ''' receipt state is checked before anything is changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            _Transaccion.BeginTransaction()

            ' Only the first Encabezado row is read; it supplies the header key and the Usuario_Id
            ' kept in _Cols.
            Dim lrw As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = lrw!Emp_Id
            _Cols.Suc_Id = lrw!Suc_Id
            _Cols.Bodega_Id = lrw!Bodega_Id
            _Cols.Boleta_Id = CLng(lrw!Boleta_Id)
            _Cols.Usuario_Id = lrw!Usuario_Id

            ' ValidaEstadoBoleta returns an empty string when changes are allowed. Any other text
            ' aborts the whole operation, and that text becomes _MsgError.
            Dim lsMsg As String = ValidaEstadoBoleta()

            If lsMsg <> "" Then
                Throw New Exception(lsMsg)
            End If

            If Not Modificar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If

            ' As in Insert, lots are processed only when Datamatrix has rows; here the helper
            ' receives True instead of False.
            If _Data.Tables.Contains("Datamatrix") AndAlso _Data.Tables("Datamatrix").Rows.Count >= 1 Then

                If Not Modificar_Detalle_Lotes(True) Then
                    Throw New Exception(_MsgError)
                End If

            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            ' Rollback runs before logging here, so an error raised while logging cannot leave the
            ' transaction open.
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a receipt with all its child rows and releases the entry counts applied to it. _Cols
    ''' must already hold the receipt key, Conteo_Tipo, Conteo_Documento and Orden_Id, because
    ''' nothing here reads them from _Data.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            _Transaccion.BeginTransaction()

            ' The state check runs inside the transaction but before any delete, so a blocked
            ' receipt is left untouched.
            Dim lsMsg As String = ValidaEstadoBoleta()

            If lsMsg <> "" Then
                Throw New Exception(lsMsg)
            End If


            ' Dependent rows are deleted first: differences, invoice data, discounts, taxes,
            ' detail and lots. The header row goes last.
            If Not Borrar_InvEntradaDiferencia() Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_BoletaFacturasDetalle() Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_BoletaFacturasDetalle_Imp() Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_BoletaFacturasEncabezado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_BoletaFacturasGastos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_BoletaFacturas() Then
                Throw New Exception(_MsgError)
            End If


            If Not Borrar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_Detalle_Lote() Then
                Throw New Exception(_MsgError)
            End If

            ' Deletes the header row matched on all four key fields. The delete's own message is
            ' rethrown so the catch rolls back every earlier delete.
            Dim lConteos_Commits As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            lConteos_Commits.Table = "Boleta_Local_Encabezado"
            lConteos_Commits.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            lConteos_Commits.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            lConteos_Commits.Where(New WELVAVEX.AccesoDatos.TField("Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            lConteos_Commits.Where(New WELVAVEX.AccesoDatos.TField("Boleta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Boleta_Id))

            If Not lConteos_Commits.Execute Then
                Throw New Exception(lConteos_Commits.MSG_Error)
            End If

            ' Loads the counts applied to this receipt into a Conteos table in _Data. The return
            ' value is not checked; if the load fails, the code below simply finds no Conteos
            ' rows, or any Conteos table already present.
            Call LlenarConteosEntrada(_Cols.Conteo_Tipo)

            Dim lsValores As String = Nothing

            If _Data.Tables.Contains("Conteos") AndAlso _Data.Tables("Conteos").Rows.Count >= 1 Then

                Dim lsValoresTemp As String = Nothing
                Dim lrw As DataRow = Nothing

                ' Builds a comma-separated id list. For Conteo_Id values 5 and 8 this gives
                ' "5,8,", and the TrimEnd below reduces it to "5,8".
                For Each lrw In _Data.Tables("Conteos").Rows

                    If lsValoresTemp = Nothing Then
                        lsValoresTemp = lsValoresTemp & lrw("Conteo_Id").ToString & ","
                    Else
                        lsValoresTemp = lsValoresTemp & lrw("Conteo_Id").ToString & ","
                    End If

                Next

                lsValores = lsValoresTemp.TrimEnd(",")
            End If

            ' In VB, comparing a String with Nothing treats Nothing as an empty string. So the
            ' update is skipped both when no list was built and when the list is empty.
            If lsValores <> Nothing Then

                Dim lConteos As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                lConteos.Table = "INV_Conteo_Entrada_Encabezado"

                ' Releases the counts by setting Documento_Aplica_Conteo back to 0, so they no
                ' longer point at the deleted receipt.
                lConteos.SetValue("Documento_Aplica_Conteo", New WELVAVEX.AccesoDatos.TValue(0))
                lConteos.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                lConteos.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
                lConteos.Where(New WELVAVEX.AccesoDatos.TField("Conteo_Tipo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Conteo_Tipo))

                ' Counts are matched on Conteo_Documento when it is non-zero; otherwise Orden_Id
                ' is used as the document number.
                If _Cols.Conteo_Documento <> 0 Then
                    lConteos.Where(New WELVAVEX.AccesoDatos.TField("conteo_documento"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Conteo_Documento))
                Else
                    lConteos.Where(New WELVAVEX.AccesoDatos.TField("conteo_documento"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_Id))
                End If

                ' Restricts the update to the ids loaded above, passed as an IN set built from the
                ' comma-separated list.
                lConteos.Where(New AccesoDatos.TField("", "conteo_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(lsValores))

                ' Failure is logged under the table name and rethrown, so the whole removal rolls
                ' back, including the header delete.
                If Not lConteos.Execute Then
                    MENSAJES.Metodos.Save_Msg(Me, lConteos.MSG_Error, "INV_Conteo_Entrada_Encabezado")
                    _MsgError = lConteos.MSG_Error
                    Throw New Exception(_MsgError)
                End If

            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Queries the Conteo_Id of entry counts for this company and branch, with the given type,
    ''' state AP, and Documento_Aplica_Conteo equal to this receipt's Boleta_Id. The result is added
    ''' to _Data as the Conteos table.
    ''' </summary>
    Public Function LlenarConteosEntrada(pTipo As Short) As Boolean

        Try

            Dim lQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            lQuery.Selected(New AccesoDatos.TField("A", "Conteo_Id"))
            lQuery.From(New AccesoDatos.TFrom("INV_Conteo_Entrada_Encabezado", "A", True))

            lQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            lQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))

            ' The document filter uses Pedido_Id when Conteo_Documento is non-zero; otherwise it
            ' uses Orden_Id.
            If _Cols.Conteo_Documento <> 0 Then
                lQuery.Where(New AccesoDatos.TField("A", "Conteo_Documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Pedido_Id))
            Else
                lQuery.Where(New AccesoDatos.TField("A", "Conteo_Documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Orden_Id))
            End If

            lQuery.Where(New AccesoDatos.TField("A", "Conteo_Estado"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("AP"))
            lQuery.Where(New AccesoDatos.TField("A", "Conteo_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pTipo))
            lQuery.Where(New AccesoDatos.TField("A", "Documento_Aplica_Conteo "), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Boleta_Id))

            If lQuery.Open Then

                ' The name Conteos is what Insert and Remove look for. If _Data already holds a
                ' table with that name, Tables.Add raises, and the catch returns False without
                ' replacing it.
                lQuery.Data.TableName = "Conteos"

                _Data.Tables.Add(lQuery.Data)
            Else
                ' A failed query is logged, but _MsgError is left unchanged, so a caller's earlier
                ' message stays in place.
                MENSAJES.Metodos.Save_Msg(Me, lQuery.MSG_Error, NameOf(LlenarConteosEntrada))

                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
