' Persists the detail, lot and header rows of an exterior boleta inside the current transaction.
' It also loads header fields into _Cols and fills _ColsDetalle from a calculation row.
' Modificar_Encabezado copies the boleta keys (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id) from the
' Encabezado table into _Cols. The delete and insert methods then filter by those keys, so the
' header must be handled first or they act on stale keys. Each modify step deletes every existing
' row of the boleta and then reinserts from _Data. Failures come back as False, with the text
' written through Save_Msg and kept in _MsgError.
Imports System.Data
Imports System.Math
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES
Partial Public Class TBoletaExterior
    Inherits TManagerTable

#Region " Metodos Privados  De Insertar "

    ''' <summary>
    ''' Walks every row of the DataMatrix table and writes one Boleta_Exterior_Detalle_Lote row per
    ''' row, keyed by the boleta values in _Cols. When pAplicar is True it first registers the
    ''' article and lot in Articulo_Lote for the company, unless that pair already exists. It stops
    ''' at the first failure and returns False; rows written before that point are not removed here.
    ''' An empty DataMatrix skips the loop and returns True.
    ''' </summary>
    Private Function Insertar_Detalle_Lotes(ByVal pAplicar As Boolean) As Boolean
        Try
            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim _tMoneda As New TMonedaCambio(Me._Transaccion.Conexion)

            For Each _R As DataRow In _Data.Tables("DataMatrix").Rows
                Dim Fecha_Vencimiento As Object = ""
                ' The expiry is parsed and then turned back into a short date string in the
                ' current culture. An empty or unparseable value throws here, and the Catch turns
                ' that into a False result.
                Fecha_Vencimiento = Date.Parse(_R("Fecha_Vencimiento")).ToShortDateString

                If pAplicar = True Then
                    ' Existe_Articulo_Lote also returns False when its query fails, so a failed
                    ' lookup leads to an insert attempt.
                    If Not (Existe_Articulo_Lote(_R("Articulo_Id"), _R("Lote"))) Then
                        Insert.Clear()
                        Insert.Table = "Articulo_Lote"
                        Insert.Into("Emp_Id", _Cols.Emp_Id)
                        Insert.Into("Articulo_Id", _R("Articulo_Id"))
                        Insert.Into("Lote_Numero", _R("Lote"))
                        Insert.Into("Lote_Estado", 1)

                        Insert.Into("Lote_Fecha_Vencimiento", Fecha_Vencimiento)
                        Insert.Into("Lote_Fecha_Ingreso", Now)

                        ' A failed master-lot insert is thrown rather than returned. The Catch
                        ' below then records a message that includes the generated SQL.
                        If (Insert.Execute = False) Then
                            Throw New Exception("Insertar_Articulo_Lote " & Insert.MSG_Error & " " & Insert.SQL)
                        End If
                    End If
                End If


                ' The boleta lot row is written whether or not pAplicar is set. Only the
                ' Articulo_Lote registration depends on it.
                Insert.Clear()
                Insert.Table = "Boleta_Exterior_Detalle_Lote"
                Insert.Into("Emp_Id", _Cols.Emp_Id)
                Insert.Into("Suc_Id", _Cols.Suc_Id)
                Insert.Into("Bodega_Id", _Cols.Bodega_Id)
                Insert.Into("Boleta_Id", _Cols.Boleta_Id)
                Insert.Into("Usuario_Id", _Cols.Usuario_Id)
                Insert.Into("Articulo_Id", _R("Articulo_Id"))
                Insert.Into("Lote_Numero", _R("Lote"))
                Insert.Into("Lote_Vence", _R("Vence"))
                Insert.Into("Lote_Cantidad", _R("Cantidad"))

                Insert.Into("Lote_Fecha_Vencimiento", Fecha_Vencimiento)

                Insert.Into("Usuario_Id_Autoriza", _Cols.Usuario_Autoriza)
                Insert.Into("Fecha_Actualizacion", Now)

                ' On failure the loop ends immediately, and the remaining DataMatrix rows are not
                ' written.
                If (Insert.Execute()) Then
                    Insert.Clear()
                Else
                    Save_Msg(Me, Insert.MSG_Error, "Insertar_Detalle_Lotes")
                    _MsgError = Insert.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Selects from Articulo_Lote filtered by company, article and lot number, and reports True
    ''' when at least one row matches. A query error also yields False, so callers cannot tell
    ''' "absent" from "lookup failed" except through _MsgError.
    ''' </summary>
    Private Function Existe_Articulo_Lote(ByVal pArticulo As String, ByVal pLoteNumero As String) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Articulo_Id", "Id"))
            Query.From(New TFrom("Articulo_Lote", "A"))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, _Cols.Emp_Id)
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, pArticulo)
            Query.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, pLoteNumero)
            If Query.Open() = True Then
                Return (Query.RowCount > 0)
            Else
                Save_Msg(Me, Query.MSG_Error, "Existe_Articulo_Lote")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, "Existe_Articulo_Lote")
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Metodos Privados  De Modificar "

    ''' <summary>
    ''' Loads the boleta keys from the first Encabezado row into _Cols, then updates the stored
    ''' header with the totals, state and apply/void data from that row. Calculo_Id is both written
    ''' and used as a filter, so this update cannot move a boleta to a different calculation. An
    ''' empty Encabezado table throws on Rows(0) and ends in the Catch as False.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            With _Data.Tables("Encabezado").Rows(0)
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.Suc_Id = .Item("Suc_Id")
                _Cols.Bodega_Id = .Item("Bodega_Id")

                _Cols.Calculo_Id = .Item("Calculo_Id")
                _Cols.Boleta_Id = .Item("Boleta_Id")
                _Cols.Usuario_Anula = .Item("Boleta_Usuario_Anula")
                _Cols.Usuario_Aplica = .Item("Boleta_Usuario_Aplica")

                Dim Update As New TUpdate(Me._Transaccion.Conexion)
                Update.Table = "Boleta_Exterior_Encabezado"
                Update.SetValue("Calculo_Id", _Cols.Calculo_Id)
                ' Usuario_Id is only overwritten when positive. A value of 0 keeps the user
                ' already stored on the header.
                If _Data.Tables("Encabezado").Rows(0).Item("Usuario_Id") > 0 Then
                    Update.SetValue("Usuario_Id", _Data.Tables("Encabezado").Rows(0).Item("Usuario_Id"))
                End If

                ' Boleta_Fecha is reset to the current time on every modification, not taken from
                ' the row.
                Update.SetValue("Boleta_Fecha", Now)
                Update.SetValue("Boleta_Subtotal", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Subtotal"))

                Update.SetValue("Boleta_Descuento", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Descuento"))
                Update.SetValue("Boleta_Impuesto", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Impuesto"))
                Update.SetValue("Boleta_Total", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Total"))
                Update.SetValue("Boleta_Estado", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Estado"))
                Update.SetValue("Boleta_Fecha_Aplica", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Fecha_Aplica"))
                Update.SetValue("Boleta_Usuario_Aplica", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Usuario_Aplica"))
                Update.SetValue("Boleta_Fecha_Anula", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Fecha_Anula"))
                Update.SetValue("Boleta_Usuario_Anula", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Usuario_Anula"))
                Update.SetValue("Boleta_Subtotal_Dolar", _Data.Tables("Encabezado").Rows(0).Item("Boleta_Subtotal_Dolar"))

                Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, _Cols.Emp_Id)
                Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, _Cols.Suc_Id)
                Update.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, _Cols.Bodega_Id)
                Update.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, _Cols.Boleta_Id)
                Update.Where(New TField("Calculo_Id"), OperadoresFiltros.Igual, _Cols.Calculo_Id)

                If (Update.Execute() = True) Then
                    Return True
                Else
                    Save_Msg(Me, Update.MSG_Error, "Modificar_Encabezado")
                    _MsgError = Update.MSG_Error
                    Return False
                End If
            End With
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the detail by deleting all of the boleta's detail rows and then reinserting them.
    ''' If the delete fails, nothing is inserted and False is returned.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            If (Borrar_Detalle() = True) Then ' Ok Borrar Detalle
                Return Insertar_Detalle()

            Else
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every Boleta_Exterior_Detalle row for the boleta. It filters by the four keys in
    ''' _Cols, without Calculo_Id, so _Cols must already hold the current boleta.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)
            Delete.Table = "Boleta_Exterior_Detalle"
            Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, _Cols.Emp_Id)
            Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, _Cols.Suc_Id)
            Delete.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, _Cols.Bodega_Id)
            Delete.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, _Cols.Boleta_Id)
            If Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, Delete.MSG_Error, "Borrar_Detalle")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same delete-then-reinsert pattern as Modificar_Detalle, applied to lot rows. pAplicar is
    ''' passed through to control the Articulo_Lote registration.
    ''' </summary>
    Private Function Modificar_Detalle_Lotes(ByVal pAplicar As Boolean) As Boolean
        Try
            If (Borrar_Detalle_Lotes() = True) Then ' Ok Borrar Detalle
                Return Insertar_Detalle_Lotes(pAplicar)

            Else
                Return False

            End If

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all lot rows of the boleta using the same four keys from _Cols.
    ''' </summary>
    Private Function Borrar_Detalle_Lotes() As Boolean
        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)
            Delete.Table = "Boleta_Exterior_Detalle_Lote"
            Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, _Cols.Emp_Id)
            Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, _Cols.Suc_Id)
            Delete.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, _Cols.Bodega_Id)
            Delete.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, _Cols.Boleta_Id)
            If (Delete.Execute() = True) Then
                Return True
            Else
                Save_Msg(Me, Delete.MSG_Error, "Borrar_Detalle_Lotes")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Metodos Privados "


    ''' <summary>
    ''' Resets _Cols and copies the header from the first row of the first table, mapping the
    ''' Boleta_* columns onto the shorter _Cols names. There is no Try here, so an empty table or a
    ''' missing column throws to the caller.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Bodega_Id = .Item("Bodega_Id")
            _Cols.Boleta_Id = .Item("Boleta_Id")
            _Cols.Calculo_Id = .Item("Calculo_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")

            _Cols.Fecha = .Item("Boleta_Fecha")
            _Cols.Subtotal = .Item("Boleta_Subtotal")
            _Cols.Descuento = .Item("Boleta_Descuento")
            _Cols.Impuesto = .Item("Boleta_Impuesto")
            _Cols.Total = .Item("Boleta_Total")
            _Cols.Estado = .Item("Boleta_Estado")
            _Cols.Fecha_Aplica = .Item("Boleta_Fecha_Aplica")
            _Cols.Usuario_Aplica = .Item("Boleta_Usuario_Aplica")
            _Cols.Fecha_Anula = .Item("Boleta_Fecha_Anula")
            _Cols.Usuario_Anula = .Item("Boleta_Usuario_Anula")
        End With


    End Sub

    ''' <summary>
    ''' Builds a single detail record in _ColsDetalle from the first row of the first table, which
    ''' holds article, cost, quantity and exchange-rate columns. Boleta_Id and Detalle_Id stay 0
    ''' because the record is not yet tied to a stored boleta.
    ''' </summary>
    Private Sub LlenarArticuloEnCaculoImp()
        _ColsDetalle.Initialize()
        With _Data.Tables(0).Rows(0)
            _ColsDetalle.Emp_Id = .Item("Emp_Id")
            _ColsDetalle.Suc_Id = .Item("Suc_Id")
            _ColsDetalle.Bodega_Id = .Item("Bodega_Id")

            _ColsDetalle.Boleta_Id = 0
            _ColsDetalle.Detalle_Id = 0

            _ColsDetalle.Articulo_Id = .Item("Articulo_Id")
            _ColsDetalle.Articulo_Nombre = .Item("Articulo_Nombre")
            _ColsDetalle.Fecha = Now
            _ColsDetalle.Transito = .Item("Detalle_Transito")
            _ColsDetalle.Bulto = 0
            ' The received and scanned quantities start at zero. Only Cantidad_Calculo takes the
            ' computed quantity.
            _ColsDetalle.Cantidad = 0
            _ColsDetalle.Cantidad_Scan = 0
            _ColsDetalle.Cantidad_Calculo = .Item("Detalle_Cantidad")
            _ColsDetalle.Bonificacion = .Item("Detalle_Bonifica")
            _ColsDetalle.Costo_Bruto = .Item("Detalle_Costo_Unitario")
            _ColsDetalle.Porc_Descuento = .Item("Detalle_Por_Descuento")
            ' The line discount is stored per unit. For example, Detalle_Descuento 50 over
            ' Detalle_Cantidad 10 gives 5. A zero quantity yields 0 instead of dividing by zero.
            If .Item("Detalle_Cantidad") <> 0 Then
                _ColsDetalle.Descuento = .Item("Detalle_Descuento") / .Item("Detalle_Cantidad")
            Else
                _ColsDetalle.Descuento = 0
            End If

            ' Costo_Neto takes the gross unit cost; the per-unit discount is not subtracted here.
            _ColsDetalle.Costo_Neto = .Item("Detalle_Costo_Unitario")

            ' Tax fields are zeroed rather than read from the row.
            _ColsDetalle.Porc_Impuesto = 0
            _ColsDetalle.Impuesto = 0
            ' Subtotals are line amounts, not per unit. A unit cost of 12.5 and a quantity of 10
            ' give a gross of 125. Subtracting the total line discount of 50 (not the per-unit 5)
            ' gives a net of 75.
            _ColsDetalle.SubTotal_Bruto = .Item("Detalle_Costo_Unitario") * .Item("Detalle_Cantidad")
            _ColsDetalle.SubTotal_Neto = _ColsDetalle.SubTotal_Bruto - .Item("Detalle_Descuento")

            _ColsDetalle.Total = .Item("Detalle_Costo_Total")

            _ColsDetalle.Costo_Promedio_Inv = .Item("AxS_Costo_Actual")

            ' Converts the unit cost to dollars using the projected exchange rate. For example,
            ' 1200 / 600 = 2. A zero or negative rate sets the dollar cost to 0 instead of
            ' dividing.
            If .Item("Calculo_TC_Proyectado") > 0 Then
                _ColsDetalle.Costo_Neto_Dolar = .Item("Detalle_Costo_Unitario") / .Item("Calculo_TC_Proyectado")
            Else
                _ColsDetalle.Costo_Neto_Dolar = 0
            End If

            ' Ultimo_Costo_Inv and Costo_Promedio_Inv both come from AxS_Costo_Actual. The dollar
            ' figure is read separately from AxS_Ultimo_Costo_Dolar.
            _ColsDetalle.Ultimo_Costo_Inv = .Item("AxS_Costo_Actual")
            _ColsDetalle.Ultimo_Costo_Inv_Dolar = .Item("AxS_Ultimo_Costo_Dolar")

            _ColsDetalle.Tipo_Cambio = .Item("Calculo_TC_Proyectado")
            _ColsDetalle.Factor_Empaque = .Item("Detalle_Factor_Unitario")
            _ColsDetalle.Pedido_Esp = .Item("Detalle_Pedido_Esp")
            _ColsDetalle.Articulo_Decimales = .Item("Articulo_Decimales")

        End With

    End Sub


#End Region

End Class
