' Reads and updates per-branch article rows, building SQL with TQuery on the connection held by
' _Transaccion. The listing methods filter Articulo_X_Sucursal against Articulo_Info by company
' and branch. They either load the result into the shared _Data set or map it into
' TRegArticuloXSucursal records. The detail methods take their keys from _Cols and report an empty
' result through _Eof and _MsgError. Errors are logged with Save_Msg and left in _MsgError. The
' price methods update state, the log and the parent and child margins in a fixed order, and the
' transactional overloads roll all of it back on the first failed step.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports WELVAVEX.Seguridad
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Precio

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable
#Region "Listados"
    ''' <summary>
    ''' Fills _Data with the id, name and loose-item flag of each article in one company and branch,
    ''' narrowed by Param.TipoFiltro. It returns True even when no rows match, with _Eof set, and
    ''' returns False with _MsgError set when the query fails.
    ''' </summary>
    Public Overloads Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)

            ' The [Es suelto] column comes from Articulo_Codigo_Padre. The added WHEN branch maps
            ' an empty parent code to NO, and SI is the value given to the TCase constructor.
            Dim _Case As New TCase(New TField("B", "Articulo_Codigo_Padre"), New TValue("SI"), "[Es suelto]")
            _Case.AddWhen(New TValue(""), New TValue("NO"))

            With _Sql
                .Selected(New TField("B", "Articulo_Id", "Id"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .Selected(_Case)

                .From(New TFrom("Articulo_X_Sucursal", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))

                ' These two conditions compare columns instead of values, so they act as the join
                ' between A and B; without them the two FROM tables would pair every row with
                ' every other.
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))

                ' Only these three filter types add a condition; any other TipoFiltro lists every
                ' article in the branch. An id filter matches the id returned by
                ' Determina_Equivalente, not the raw Param.Articulo.
                If Param.TipoFiltro = TParam.Articulo_Id Then
                    .Where(New TField("B", "Articulo_Id"), , New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
                ElseIf Param.TipoFiltro = TParam.Articulo_Nombre Then
                    .Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Consulta Then
                    ' The Parecido match is applied to the name and id joined together, so one
                    ' search text can hit either part.
                    .Where(New TField("B", "Articulo_Nombre + B.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

            End With

            If _Sql.Open() Then
                ' _Eof records whether the result was empty, but an empty result still counts as
                ' success.
                _Eof = _Sql.RowCount <= 0

                ' Clear is called before the new table is added, so _Data holds only this query's
                ' result.
                Clear()
                _Data.Tables.Add(_Sql.Data)

                _MsgError = ""
                ' _Cols is reset rather than loaded from a row, so after a listing the
                ' current-record fields hold their initial values.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "List")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the same query as List but returns typed records instead of filling _Data. It returns
    ''' an empty list when nothing matches and Nothing, with _MsgError set, on any error.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegArticuloXSucursal)


        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            Dim _List As List(Of TRegArticuloXSucursal) = New List(Of TRegArticuloXSucursal)

            ' Here the CASE yields Boolean values under the alias Es_suelto, and the mapping below
            ' reads the column back by that exact name.
            Dim _Case As New TCase(New TField("B", "Articulo_Codigo_Padre"), New TValue(True), "[Es_suelto]")
            _Case.AddWhen(New TValue(""), New TValue(False))

            With _Sql
                .Selected(New TField("B", "Articulo_Id", "Id"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .Selected(_Case)

                .From(New TFrom("Articulo_X_Sucursal", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))

                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))

                If Param.TipoFiltro = TParam.Articulo_Id Then
                    .Where(New TField("B", "Articulo_Id"), , New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
                ElseIf Param.TipoFiltro = TParam.Articulo_Nombre Then
                    .Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Consulta Then
                    .Where(New TField("B", "Articulo_Nombre + B.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

            End With


            If _Sql.Open() Then
                ' Each row becomes a new TRegArticuloXSucursal through late-bound ! access on the
                ' aliases Id, Nombre and Es_suelto. Renaming an alias in the select list breaks
                ' this mapping at run time, not at compile time.
                _List = (From A In _Sql.Data.Rows.Cast(Of Object) _
                            Select art = New TRegArticuloXSucursal With
                            {
                             .Articulo_Id = A!Id,
                             .Articulo_Nombre = A!Nombre,
                             .Es_Suelto = A!Es_suelto
                            }).ToList
            Else
                ' A failed Open is turned into an exception so the catch block handles it like any
                ' other error; unlike List, this path does not call Save_Msg.
                Throw New Exception(_Sql.MSG_Error)
            End If


            Return _List

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads the full cost, discount, tax, margin and price row for the article keyed by
    ''' _Cols.Emp_Id, Suc_Id and Articulo_Id, then calls Record_Load. The caller must set those
    ''' three keys first.
    ''' </summary>
    Public Function ListDetalle_Articulo() As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)

            With _Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Documento_tipo"))
                .Selected(New TField("A", "Documento_id"))
                .Selected(New TField("A", "AxS_Costo_Bruto"))
                .Selected(New TField("A", "AxS_Descuento"))
                .Selected(New TField("A", "AxS_Porc_Descuento"))
                .Selected(New TField("A", "AxS_Pronto_Pago"))
                .Selected(New TField("A", "AxS_Porc_Pronto_Pago"))
                .Selected(New TField("A", "AxS_Costo_Neto"))
                .Selected(New TField("A", "AxS_Impuesto"))
                .Selected(New TField("A", "AxS_Porc_Impuesto"))
                .Selected(New TField("A", "AxS_Costo_Total"))
                .Selected(New TField("A", "Prov_id"))
                .Selected(New TField("A", "AxS_Costo_Actual"))
                .Selected(New TField("A", "AxS_Costo_Anterior"))
                .Selected(New TField("A", "AxS_Ultimo_Costo"))
                .Selected(New TField("A", "AxS_Precio_Fijo"))

                ' Margins and prices come in six numbered levels.
                .Selected(New TField("A", "AxS_Margen1"))
                .Selected(New TField("A", "AxS_Margen2"))
                .Selected(New TField("A", "AxS_Margen3"))
                .Selected(New TField("A", "AxS_Margen4"))
                .Selected(New TField("A", "AxS_Margen5"))
                .Selected(New TField("A", "AxS_Margen6"))

                .Selected(New TField("A", "AxS_Precio1"))
                .Selected(New TField("A", "AxS_Precio2"))
                .Selected(New TField("A", "AxS_Precio3"))
                .Selected(New TField("A", "AxS_Precio4"))
                .Selected(New TField("A", "AxS_Precio5"))
                .Selected(New TField("A", "AxS_Precio6"))
                .Selected(New TField("A", "AxS_Activo_Venta"))
                .Selected(New TField("A", "AxS_Activo"))
                .Selected(New TField("A", "AxS_ABC"))
                .Selected(New TField("A", "AxS_ABC_Auto"))
                .Selected(New TField("A", "AxS_Costo_Bruto_Dolar"))
                .Selected(New TField("A", "AxS_Costo_Actual_Dolar"))
                .Selected(New TField("A", "AxS_Ultimo_Costo_Dolar"))
                .Selected(New TField("A", "AxS_Tipo_Cambio"))
                .Selected(New TField("A", "AxS_Desc_Precios"))
                .Selected(New TField("A", "AxS_Limite_Desc"))
                .Selected(New TField("A", "AxS_Fecha_Act_UC"))
                .Selected(New TField("A", "AxS_Fec_Actualizacion"))

                ' Only one table is read, and Articulo_Id is used as it stands, without the
                ' Determina_Equivalente lookup that the other detail query applies.
                .From(New TFrom("Articulo_x_Sucursal", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))

            End With

            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Sql.Data)

                    ' Record_Load is called only after the new table is in _Data.
                    Record_Load()

                    Return True
                Else
                    ' Unlike List, an empty result counts as a failure here: the method returns
                    ' False with "No hay datos", and _Cols is reset, which also clears the keys
                    ' the caller supplied.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Save_Msg(Me, _Sql.MSG_Error, "ListDetalle_Articulo")
                _MsgError = _Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListDetalle_Articulo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the name, short name, default unit type and the packed volume and weight, with their
    ''' unit symbols, for one article in _Cols.Emp_Id. The article is looked up through the
    ''' equivalent of _Cols.Articulo_Id. The result stays in _Data and is not loaded into _Cols.
    ''' </summary>
    Public Function Detalle_Articulo_Hablador() As Boolean
        'Detalle completo sin hacer uso de los demás campos.
        Try
            ' Unidad is joined twice, as P for the weight unit and V for the volume unit. Both are
            ' inner joins, so an article missing either unit row returns no data and the method
            ' returns False.
            Dim _JoinPeso As New TJoin(TTipoJoin.Inner, "Unidad", "P", True)
            _JoinPeso.Where(New TField("P", "Emp_Id"), , New TField("A", "Emp_Id"))
            _JoinPeso.Where(New TField("P", "Unidad_Id"), , New TField("A", "Unidad_Id_Peso"))

            Dim _JoinVolumen As New TJoin(TTipoJoin.Inner, "Unidad", "V", True)
            _JoinVolumen.Where(New TField("V", "Emp_Id"), , New TField("A", "Emp_Id"))
            _JoinVolumen.Where(New TField("V", "Unidad_Id"), , New TField("A", "Unidad_Id_Volumen"))

            Dim _Sql As New TQuery(_Transaccion.Conexion)

            With _Sql
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("A", "Articulo_Nombre_Corto"))

                .Selected(New TField("A", "Unidad_Tipo_Default", "Tipo_Unidad"))

                .Selected(New TField("V", "Unidad_Simbolo", "Simbolo_Volumen"))
                .Selected(New TField("A", "Articulo_Cubicaje_Empaque", "Cubicaje"))
                .Selected(New TField("A", "Unidad_Id_Volumen", "Unidad_Volumen"))

                .Selected(New TField("P", "Unidad_Simbolo", "Simbolo_Peso"))
                .Selected(New TField("A", "Articulo_Peso_Empaque", "Peso"))
                .Selected(New TField("A", "Unidad_Id_Peso", "Unidad_Peso"))

                .From(New TFrom("Articulo_info", "A", True))
                .From(_JoinPeso)
                .From(_JoinVolumen)

                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                ' Determina_Equivalente is applied here as in the id filter of List, so the row
                ' read can belong to a different id than _Cols.Articulo_Id.
                .Where(New TField("A", "Articulo_Id"), , New TValue(Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)))

            End With


            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Sql.Data)

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Detalle_Articulo_Hablador")
                _MsgError = _Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls Obtener_Niveles to fill _Data. Then, for each row of the first table, it reads
    ''' Axb_Activo for Param.Articulo at that row's Suc_id and writes the value into Activo, setting
    ''' Asociado to True. The table must have Suc_id, Activo and Asociado columns.
    ''' </summary>
    Public Function ObtenerLocalizacion(Param As ParamFilter) As Boolean
        Try

            If (Obtener_Niveles(Param)) Then
                ' When Obtener_Niveles succeeds but finds no rows, the method returns True without
                ' running any query.
                If Not _Eof Then
                    ' One TQuery is reused for every row; the Clear call at the start of each pass
                    ' drops the previous select, from and where parts so the conditions do not
                    ' pile up.
                    Dim _Sql As New TQuery(_Transaccion.Conexion)

                    For Each _Row As DataRow In _Data.Tables(0).Rows
                        Try
                            With _Sql

                                .Clear()

                                .Selected(New TField("A", "Axb_Activo"))

                                .From(New TFrom("Articulo_X_Sucursal", "A", True))

                                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                                .Where(New TField("A", "Suc_Id"), , New TValue(_Row!Suc_id))
                                .Where(New TField("A", "Articulo_Id"), , New TValue(Param.Articulo))

                                If .Open Then
                                    ' A branch with no matching row keeps whatever Activo and
                                    ' Asociado values Obtener_Niveles gave it.
                                    If _Sql.RowCount > 0 Then
                                        _Row!Activo = _Sql.Data.Rows(0)!Axb_Activo
                                        _Row!Asociado = True
                                    End If
                                Else
                                    ' A failed Open is only logged, and the loop goes on to the
                                    ' next row. Only an exception stops the loop with False, and
                                    ' rows already updated keep their new values.
                                    Save_Msg(Me, _Sql.MSG_Error, "ObtenerLocalizacion")
                                End If

                            End With
                        Catch ex As Exception
                            Save_Msg(Me, ex.Message, ex.Source)
                            _MsgError = ex.Message
                            Return False
                        End Try
                    Next
                End If
            Else
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Modify"
    ''' <summary>
    ''' Runs the whole price change as one transaction: the state update, the parent price log, the
    ''' parent margin and price update, the child log, then the child update. Each step returns
    ''' False with _MsgError set, and that message is thrown so the catch rolls back every step.
    ''' This overload passes -1 as the user id to both log inserts.
    ''' </summary>
    Public Function ModifyPrecios_ConTransaccion() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Actualizar_Estado() Then
                ' Throwing _MsgError keeps the failing step's own message as the final _MsgError
                ' after the rollback.
                Throw New Exception(_MsgError)
            End If

            ' Each log entry is written just before its matching update, inside the same
            ' transaction, so a failure in either undoes both.
            If Not Inserta_Bitacora_Cambio_Precios("Cat", -1) Then
                Throw New Exception(_MsgError)
            End If

            If Not Actualizar_Precio_Margen_Padre() Then
                Throw New Exception(_MsgError)
            End If

            If Not Inserta_Bitacora_Cambio_Precios_Hijo("Cat", -1) Then
                Throw New Exception(_MsgError)
            End If

            If Not Actualizar_Precio_Margen_Hijo() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same sequence as the overload without parameters, but records pUsuario_Id in both
    ''' log entries instead of -1.
    ''' </summary>
    Public Function ModifyPrecios_ConTransaccion(pUsuario_Id As Int32) As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Actualizar_Estado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Inserta_Bitacora_Cambio_Precios("Cat", pUsuario_Id) Then
                Throw New Exception(_MsgError)
            End If

            If Not Actualizar_Precio_Margen_Padre() Then
                Throw New Exception(_MsgError)
            End If

            If Not Inserta_Bitacora_Cambio_Precios_Hijo("Cat", pUsuario_Id) Then
                Throw New Exception(_MsgError)
            End If

            If Not Actualizar_Precio_Margen_Hijo() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the parent and then the child prices, with no transaction of its own and no log
    ''' entries; the child update is given pRow. If the child update fails, the parent change is not
    ''' rolled back here.
    ''' </summary>
    Public Function ModifyPrecios(pRow As DataRow) As Boolean
        Try
            If Not Actualizar_Precio_Margen_Padre() Then
                Throw New Exception(_MsgError)
            End If

            If Not Actualizar_Precio_Margen_Hijo(pRow) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            ' Both step failures and exceptions end here, so each is logged once and its message
            ' is kept in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
