' Keeps rows of the INV_Cola_Existencias inventory queue table in step with the record held in
' Col, and adds rows to the Inv_Cola_Existencias_Lote table for lot-level movements. Each write or
' read builds one statement with the TInsert, TUpdate, TDelete or TQuery builders from the
' record's key fields: company, branch, warehouse, article and queue date. Insert, Modify and
' Insert_Cola_Existencias_Lote first call Cargar_Moneda, which loads the company parameters and
' the current dollar exchange rate into fields that the dollar-cost column then reads. ListKey
' fills Col from the first matching row through Record_Load. List only leaves the result set in
' the inherited data set. Failures are reported through the Boolean result, Save_Msg and _MsgError
' rather than by raising.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Public Class TColaInventario
    Inherits TManagerTable
    ''' <summary>
    ''' Current record. Every statement reads its keys and values from here, and ListKey writes the
    ''' loaded row back into it, so callers set it before calling a method.
    ''' </summary>
    Private _Cols As New TRegColaInventario
    ''' <summary>
    ''' Exchange-rate helper whose Col.Monto holds the rate used for the dollar columns.
    ''' Cargar_Moneda replaces it with a new instance on every call, so this initial instance is
    ''' only a placeholder until then.
    ''' </summary>
    Private _Moneda_Tipo_Cambio As New WELVAVEX.Catalogos.TMonedaCambio(Me._Transaccion.Conexion)
    ''' <summary>
    ''' Company parameters with the local and dollar currency codes. Cargar_Moneda assigns this
    ''' field and keeps the previous value when loading fails.
    ''' </summary>
    Private _ParamEmpresa As TRegParamEmpresa


    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegColaInventario
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegColaInventario)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds one queue row built from Col. Cola_Fecha is stamped with the current time, not
    ''' Col.Fecha, so Modify, Remove and ListKey can match the row later only if Col.Fecha is given
    ''' that exact stored timestamp.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _Sql As New TInsert(_Transaccion.Conexion)

            ' Must run before the With block, because the dollar cost and rate columns below read
            ' _ParamEmpresa and _Moneda_Tipo_Cambio as this call leaves them.
            Cargar_Moneda()

            With _Sql
                .Table = "INV_Cola_Existencias"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Bodega_id", New TValue(_Cols.Bodega_id))
                ' Any exception from reading Caja_id or adding the column is swallowed, so the
                ' insert still goes ahead without a Caja_Id value instead of failing.
                Try
                    .Into("Caja_Id", New TValue(_Cols.Caja_id))
                Catch ex As Exception
                End Try
                .Into("Articulo_id", New TValue(_Cols.Articulo_id))
                .Into("Cola_Fecha", New TValue(Now))
                .Into("Tipo_Operacion", New TValue(_Cols.Operacion))
                .Into("Cola_Cantidad", New TValue(_Cols.Cantidad))
                .Into("Cola_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
                .Into("Cola_Descuento", New TValue(_Cols.Descuento))
                .Into("Cola_Porc_Descuento", New TValue(_Cols.Porc_Descuento))
                .Into("Cola_Pronto_Pago", New TValue(_Cols.Pronto_Pago))
                .Into("Cola_Porc_Pronto_Pago", New TValue(_Cols.Porc_Pronto_Pago))
                .Into("Cola_Costo_Neto", New TValue(_Cols.Costo_Neto))
                .Into("Cola_Impuesto", New TValue(_Cols.Impuesto))
                .Into("Cola_Porc_Impuesto", New TValue(_Cols.Porc_Impuesto))
                .Into("Cola_Total", New TValue(_Cols.Total))
                .Into("Prov_id", New TValue(_Cols.Prov_id))
                .Into("Documento_Tipo", New TValue(_Cols.Documento_Tipo))
                .Into("Documento_id", New TValue(_Cols.Documento_id))
                .Into("Suc_Id_Relacion", New TValue(_Cols.Suc_Id_Relacion))
                .Into("Bodega_Id_Relacion", New TValue(_Cols.Bodega_Id_Relacion))
                ' The dollar cost is derived from Costo_Neto by the exchange helper, using the
                ' company's local and dollar currencies and the rate loaded by Cargar_Moneda. The
                ' same rate is stored next to it in Cola_Tipo_Cambio, so each row records the rate
                ' it was converted with.
                .Into("Cola_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1,
                                                                                        _Moneda_Tipo_Cambio.Col.Monto, _Cols.Costo_Neto)))
                .Into("Cola_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))


                .Into("Cliente_Id", New TValue(_Cols.Cliente_Id))


                ' The column is added only when a user is set. Otherwise it is left out of the
                ' statement entirely, and the database supplies whatever it does for an omitted
                ' column.
                If Not IsNothing(_Cols.Usuario_Id_Aplica) Then .Into("Usuario_Id_Aplica", New TValue(_Cols.Usuario_Id_Aplica))


                ' A failed execution is logged under the method name, and the builder's message is
                ' copied to _MsgError so callers can read it after a False result.
                If .Execute Then
                    Insert = True
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "Insert")
                    _MsgError = _Sql.MSG_Error
                    Insert = False
                End If
            End With
            _Sql = Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the amounts of the row matched by the five key fields, including its exact
    ''' Cola_Fecha. Caja_Id, Cliente_Id and Usuario_Id_Aplica are not among the columns set, so they
    ''' keep their stored values.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim _Sql As New TUpdate(_Transaccion.Conexion)

            ' Reloads the parameters and exchange rate so the dollar cost below uses the rate
            ' current at modification time, not the one stored when the row was inserted.
            Cargar_Moneda()

            With _Sql
                .Table = "INV_Cola_Existencias"
                ' Cola_id is written as a value here, not used as a filter. Rows are located only
                ' by the Where conditions below.
                .SetValue("Cola_id", New TValue(_Cols.Cola_id))
                .SetValue("Tipo_Operacion", New TValue(_Cols.Operacion))
                .SetValue("Cola_Cantidad", New TValue(_Cols.Cantidad))
                .SetValue("Cola_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
                .SetValue("Cola_Descuento", New TValue(_Cols.Descuento))
                .SetValue("Cola_Porc_Descuento", New TValue(_Cols.Porc_Descuento))
                .SetValue("Cola_Pronto_Pago", New TValue(_Cols.Pronto_Pago))
                .SetValue("Cola_Porc_Pronto_Pago", New TValue(_Cols.Porc_Pronto_Pago))
                .SetValue("Cola_Costo_Neto", New TValue(_Cols.Costo_Neto))
                .SetValue("Cola_Impuesto", New TValue(_Cols.Impuesto))
                .SetValue("Cola_Porc_Impuesto", New TValue(_Cols.Porc_Impuesto))
                .SetValue("Cola_Total", New TValue(_Cols.Total))
                .SetValue("Prov_id", New TValue(_Cols.Prov_id))
                .SetValue("Documento_Tipo", New TValue(_Cols.Documento_Tipo))
                .SetValue("Documento_id", New TValue(_Cols.Documento_id))
                .SetValue("Suc_Id_Relacion", New TValue(_Cols.Suc_Id_Relacion))
                .SetValue("Bodega_Id_Relacion", New TValue(_Cols.Bodega_Id_Relacion))

                .SetValue("Cola_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1,
                                                                                        _Moneda_Tipo_Cambio.Col.Monto, _Cols.Costo_Neto)))
                .SetValue("Cola_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                ' Every condition is an equality on a key field. If Col.Fecha differs from the
                ' stored timestamp by any amount, nothing is updated.
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
                .Where(New TField("Bodega_id"), , New TValue(_Cols.Bodega_id))
                .Where(New TField("Articulo_id"), , New TValue(_Cols.Articulo_id))
                .Where(New TField("Cola_Fecha"), , New TValue(_Cols.Fecha))
                If .Execute Then
                    Modify = True
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "Modify")
                    _MsgError = _Sql.MSG_Error
                    Modify = False
                End If
            End With
            _Sql = Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rows matching the same five-field key used by Modify. Cola_id plays no part, so
    ''' every row sharing that key is removed.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Sql As New TDelete(_Transaccion.Conexion)
            With _Sql
                .Table = "INV_Cola_Existencias"
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
                .Where(New TField("Bodega_id"), , New TValue(_Cols.Bodega_id))
                .Where(New TField("Articulo_id"), , New TValue(_Cols.Articulo_id))
                .Where(New TField("Cola_Fecha"), , New TValue(_Cols.Fecha))
                ' An Execute that succeeds is treated as success, whether or not any row matched
                ' the key.
                If .Execute Then
                    Remove = True
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "Remove")
                    _MsgError = _Sql.MSG_Error
                    Remove = False
                End If
            End With
            _Sql = Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' Loads one queue entry into Col by its full key. A True result means at least one row matched
    ''' and the first was copied into Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            With _Sql
                .Selected(New TField("A", "Cola_id"))
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Bodega_id"))
                ' Caja_Id is fetched here, but Record_Load does not copy it, so Col.Caja_id is
                ' left as Initialize sets it.
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Cola_Fecha"))
                .Selected(New TField("A", "Tipo_Operacion"))
                .Selected(New TField("A", "Cola_Cantidad"))
                .Selected(New TField("A", "Cola_Costo_Bruto"))
                .Selected(New TField("A", "Cola_Descuento"))
                .Selected(New TField("A", "Cola_Porc_Descuento"))
                .Selected(New TField("A", "Cola_Pronto_Pago"))
                .Selected(New TField("A", "Cola_Porc_Pronto_Pago"))
                .Selected(New TField("A", "Cola_Costo_Neto"))
                .Selected(New TField("A", "Cola_Impuesto"))
                .Selected(New TField("A", "Cola_Porc_Impuesto"))
                .Selected(New TField("A", "Cola_Total"))
                .Selected(New TField("A", "Prov_id"))
                .Selected(New TField("A", "Documento_Tipo"))
                .Selected(New TField("A", "Documento_id"))
                .Selected(New TField("A", "Suc_Id_Relacion"))
                .Selected(New TField("A", "Bodega_Id_Relacion"))
                .From(New TFrom("INV_Cola_Existencias", "A", True))
                .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), , New TValue(_Cols.Bodega_id))
                .Where(New TField("A", "Articulo_id"), , New TValue(_Cols.Articulo_id))
                .Where(New TField("A", "Cola_Fecha"), , New TValue(_Cols.Fecha))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the new table is added, so table 0 is this query's
                        ' result when Record_Load reads it.
                        Clear()
                        _Data.Tables.Add(_Sql.Data)
                        Record_Load()
                        ListKey = True
                    Else
                        ' With no match, Col is reset, so key values the caller had set are lost
                        ' and must be set again before retrying.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        ListKey = False
                    End If
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "ListKey")
                    _MsgError = _Sql.MSG_Error
                    ListKey = False
                End If
            End With
            _Sql = Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the result set for the current key without copying it into Col. The rows stay in the
    ''' inherited data set for the caller to read.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            With _Sql
                .Selected(New TField("A", "Cola_id"))
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Bodega_id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Cola_Fecha"))
                .Selected(New TField("A", "Tipo_Operacion"))
                .Selected(New TField("A", "Cola_Cantidad"))
                .Selected(New TField("A", "Cola_Costo_Bruto"))
                .Selected(New TField("A", "Cola_Descuento"))
                .Selected(New TField("A", "Cola_Porc_Descuento"))
                .Selected(New TField("A", "Cola_Pronto_Pago"))
                .Selected(New TField("A", "Cola_Porc_Pronto_Pago"))
                .Selected(New TField("A", "Cola_Costo_Neto"))
                .Selected(New TField("A", "Cola_Impuesto"))
                .Selected(New TField("A", "Cola_Porc_Impuesto"))
                .Selected(New TField("A", "Cola_Total"))
                .Selected(New TField("A", "Prov_id"))
                .Selected(New TField("A", "Documento_Tipo"))
                .Selected(New TField("A", "Documento_id"))
                .Selected(New TField("A", "Suc_Id_Relacion"))
                .Selected(New TField("A", "Bodega_Id_Relacion"))
                .From(New TFrom("INV_Cola_Existencias", "A", True))
                .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), , New TValue(_Cols.Bodega_id))
                .Where(New TField("A", "Articulo_id"), , New TValue(_Cols.Articulo_id))
                .Where(New TField("A", "Cola_Fecha"), , New TValue(_Cols.Fecha))
                ' Unlike ListKey, an empty result still returns True. _Eof is the only signal that
                ' nothing matched: for example, zero rows gives _Eof True and List True.
                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    _MsgError = ""
                    ' Col is reset even when rows were found, so after List the key fields must be
                    ' set again before calling another method that filters on them.
                    _Cols.Initialize()
                    List = True
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "List")
                    _MsgError = _Sql.MSG_Error
                    List = False
                End If
            End With
            _Sql = Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Adds a lot-level movement with lot number, expiry date, entry authorization, agency, client,
    ''' affiliate and document identifiers, but without the cost columns. Like Insert, it stamps
    ''' Cola_Fecha with the current time.
    ''' </summary>
    Public Function Insert_Cola_Existencias_Lote() As Boolean
        Try
            Dim _Sql As New TInsert(_Transaccion.Conexion)

            Cargar_Moneda()

            With _Sql
                .Table = "Inv_Cola_Existencias_Lote"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Bodega_id", New TValue(_Cols.Bodega_id))
                .Into("Lote_Numero", New TValue(_Cols.Lote_Numero))
                .Into("Articulo_id", New TValue(_Cols.Articulo_id))
                .Into("Cola_Fecha", New TValue(Now))
                .Into("Tipo_Operacion", New TValue(_Cols.Operacion))
                .Into("Cola_Cantidad", New TValue(_Cols.Cantidad))
                .Into("Articulo_Fecha_Vence", New TValue(_Cols.Articulo_Fecha_Vence))
                .Into("Usuario_Autoriza_Entrada", New TValue(_Cols.Usuario_Autoriza_Entrada))
                .Into("Fecha_Autoriza_Entrada", New TValue(_Cols.Fecha_Autoriza_Entrada))
                .Into("Prov_id", New TValue(_Cols.Prov_id))
                .Into("Agencia_Id", New TValue(_Cols.Agencia_Id))
                .Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
                .Into("Afiliado_id", New TValue(_Cols.Afiliado_id))
                .Into("Documento_Tipo", New TValue(_Cols.Documento_Tipo))
                .Into("TipoDocumento_Id", New TValue(_Cols.TipoDocumento_Id))
                .Into("Documento_id", New TValue(_Cols.Documento_id))
                .Into("SubDocumento_Id", New TValue(_Cols.SubDocumento_Id))
                ' Unlike in Insert, Caja_id is added without a guard, so an exception here ends
                ' the method through the outer Catch and it returns False.
                .Into("Caja_id", New TValue(_Cols.Caja_id))
                .Into("Suc_Id_Relacion", New TValue(_Cols.Suc_Id_Relacion))
                .Into("Bodega_Id_Relacion", New TValue(_Cols.Bodega_Id_Relacion))


                If Not IsNothing(_Cols.Usuario_Id_Aplica) Then .Into("Usuario_Id_Aplica", New TValue(_Cols.Usuario_Id_Aplica))


                If .Execute Then
                    Insert_Cola_Existencias_Lote = True
                Else
                    ' A failure is logged under the label "Insert", so messages from this method
                    ' cannot be told apart from those of Insert by that label alone.
                    Save_Msg(Me, _Sql.MSG_Error, "Insert")
                    _MsgError = _Sql.MSG_Error
                    Insert_Cola_Existencias_Lote = False
                End If
            End With
            _Sql = Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert_Cola_Existencias_Lote = False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in the data set into Col. It relies on ListKey
    ''' having cleared the data set and checked that at least one row exists, because with no rows
    ''' the Rows(0) access would fail.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Resetting first clears any field the query does not supply, such as Caja_id and
        ' Usuario_Id_Aplica, so no value from a previous record remains in Col.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Cola_id = .Item("Cola_id")
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Bodega_id = .Item("Bodega_id")
            _Cols.Articulo_id = .Item("Articulo_id")
            _Cols.Fecha = .Item("Cola_Fecha")
            _Cols.Operacion = .Item("Tipo_Operacion")
            _Cols.Cantidad = .Item("Cola_Cantidad")
            _Cols.Costo_Bruto = .Item("Cola_Costo_Bruto")
            _Cols.Descuento = .Item("Cola_Descuento")
            _Cols.Porc_Descuento = .Item("Cola_Porc_Descuento")
            _Cols.Pronto_Pago = .Item("Cola_Pronto_Pago")
            _Cols.Porc_Pronto_Pago = .Item("Cola_Porc_Pronto_Pago")
            _Cols.Costo_Neto = .Item("Cola_Costo_Neto")
            _Cols.Impuesto = .Item("Cola_Impuesto")
            _Cols.Porc_Impuesto = .Item("Cola_Porc_Impuesto")
            _Cols.Total = .Item("Cola_Total")
            _Cols.Prov_id = .Item("Prov_id")
            _Cols.Documento_Tipo = .Item("Documento_Tipo")
            _Cols.Documento_id = .Item("Documento_id")
            _Cols.Suc_Id_Relacion = .Item("Suc_Id_Relacion")
            _Cols.Bodega_Id_Relacion = .Item("Bodega_Id_Relacion")
        End With
    End Sub

    ''' <summary>
    ''' Yields 1 for every call, whatever the table holds.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        GetNext_Identity = 1
    End Function

    ''' <summary>
    ''' Refreshes the two currency fields used by the dollar-cost columns, keyed by Col.Emp_id, so
    ''' Col.Emp_id must be set before calling it.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean
        ' This local has the same name as the field, so the field is reached only through Me in
        ' the lines below.
        Dim _ParamEmpresa As New TParametrosEmpresa(_Transaccion.Conexion)
        ' When the parameters cannot be loaded, the field keeps the previous company's parameters,
        ' or stays empty on a first call.
        If _ParamEmpresa.Load(_Cols.Emp_id) Then
            Me._ParamEmpresa = _ParamEmpresa.Param
        End If
        Me._Moneda_Tipo_Cambio = New WELVAVEX.Catalogos.TMonedaCambio(Me._Transaccion.Conexion)
        ' Loads the dollar rate for the current time into the helper's Col.Monto, which Insert and
        ' Modify then pass to Aplica_Cambio and store as Cola_Tipo_Cambio.
        Me._Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_id, Now, Me._ParamEmpresa.Moneda_Dolar)
    End Function

End Class
