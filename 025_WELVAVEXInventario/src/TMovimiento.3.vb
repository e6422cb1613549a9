' Lists inventory movement headers for a date range, and applies or receives a movement already
' loaded into _Data. The two list methods build a TQuery over Mov_Inventario_Encabezado joined to
' Bodega, filtered by the company, branch, state and adjustment type held in _Cols. On a non-empty
' result they call Clear and add the result table to _Data. Aplicar and Recibir read the first row
' of the "Encabezado" table, copy its keys into _Cols, then call detail and header helpers in a
' fixed order, throwing on the first failure so the catch rolls back. Transactions begin, commit
' and roll back only when _IniciarTransaccion is set; otherwise the caller controls them.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports Welvavex.Parametros
Imports WELVAVEX.CuentasXCobrar


Partial Public Class TMovimiento
    Inherits TManagerTable


    'LISTAS POR FECHA

    Public Function ListaXFechas(ByVal pFechaDesde As Date, ByVal pFechaHasta As Date) As Boolean

        ' Returns True only when the query opens and yields at least one row. An empty result
        ' returns False with _MsgError blank, while a query or runtime failure returns False with
        ' _MsgError filled, so callers tell "nothing found" from "error" by _MsgError.
        Try
            ' Crear las columnas que solicita la pantalla

            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("B", "Bodega_Nombre"))
            ' Mov_Id comes back aliased as "Id" and Mov_Fecha as "Fecha", so consumers of the
            ' result table must use those aliases.
            _Sql.Selected(New TField("A", "Mov_Id", "Id"))
            _Sql.Selected(New TField("A", "Tipo_Id"))
            _Sql.Selected(New TField("A", "Usuario_Id"))
            _Sql.Selected(New TField("A", "Suc_Destino"))
            _Sql.Selected(New TField("A", "Bodega_Destino"))
            _Sql.Selected(New TField("A", "Mov_Tipo_Ajuste"))
            _Sql.Selected(New TField("A", "Mov_Fecha", "Fecha"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Aplicado"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Anulado"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Despachado"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Impreso"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Ingreso"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Recibido"))
            _Sql.Selected(New TField("A", "Mov_Subtotal"))
            _Sql.Selected(New TField("A", "Mov_Total"))
            _Sql.Selected(New TField("A", "Mov_Precio_Total"))
            _Sql.Selected(New TField("A", "Mov_Comentario"))
            _Sql.Selected(New TField("A", "Mov_Estado"))
            _Sql.Selected(New TField("A", "Mov_Utilizado"))
            _Sql.Selected(New TField("A", "Mov_Interbodega"))
            _Sql.Selected(New TField("A", "Mov_Aplicar_Consignacion"))
            _Sql.Selected(New TField("A", "Mov_Usuario_Aplica"))
            _Sql.Selected(New TField("A", "Mov_Usuario_Anula"))
            _Sql.Selected(New TField("A", "Mov_Usuario_Recibe"))

            ' Listing both tables and joining them in the Where clauses below makes this an inner
            ' join, so a movement whose warehouse row is missing from Bodega is not listed.
            _Sql.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
            _Sql.From(New TFrom("Bodega", "B", True))

            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            ' An estado of "TO" drops the state filter and lists movements in every state; any
            ' other value must match Mov_Estado exactly.
            If _Cols.Estado <> "TO" Then
                _Sql.Where(New TField("A", "Mov_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
            End If

            _Sql.Where(New TField("A", "Mov_Tipo_Ajuste"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Ajuste))
            ' Both date bounds are inclusive, so desde 1 and hasta 31 keep movements dated on the
            ' 1st and on the 31st.
            _Sql.Where(New TField("A", "Mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
            _Sql.Where(New TField("A", "Mov_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFechaHasta))

            'Traer datos de la bodega
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            _Sql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))

            ' Highest Mov_Id first, so the newest-numbered movement heads the list.
            _Sql.OrdenBy("A", "Mov_Id", TipoOrden.Descendente)

            If _Sql.Open Then
                ' Clear runs only on a non-empty result, just before the new table is added; an
                ' empty result leaves _Data untouched here and only resets _Eof, _MsgError and
                ' _Cols.
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Query failure is logged under the method name and its message kept in _MsgError;
                ' _Eof is not changed on this path.
                WELVAVEX.MENSAJES.Save_Msg(Me, _Sql.MSG_Error, "ListaXFechas")
                _MsgError = _Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    'Lista de movimientos  por FECHAS-> RECEPCION
    Public Function ListaXFechasRecepcion(ByVal pFechaDesde As Date, ByVal pFechaHasta As Date) As Boolean

        ' Same shape as ListaXFechas, but seen from the receiving side. It matches _Cols.Suc_Id
        ' against Suc_Destino and always applies the state filter. It also returns Orden_Id and
        ' Mov_Estado_Interfaz.
        Try
            ' Crear las columnas que solicita la pantalla

            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("B", "Bodega_Nombre"))
            _Sql.Selected(New TField("A", "Mov_Id", "Id"))
            _Sql.Selected(New TField("A", "Tipo_Id"))
            _Sql.Selected(New TField("A", "Usuario_Id"))
            _Sql.Selected(New TField("A", "Suc_Destino"))
            _Sql.Selected(New TField("A", "Bodega_Destino"))
            _Sql.Selected(New TField("A", "Mov_Tipo_Ajuste"))
            _Sql.Selected(New TField("A", "Mov_Fecha", "Fecha"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Aplicado"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Anulado"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Despachado"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Impreso"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Ingreso"))
            _Sql.Selected(New TField("A", "Mov_Fecha_Recibido"))
            _Sql.Selected(New TField("A", "Mov_Subtotal"))
            _Sql.Selected(New TField("A", "Mov_Total"))
            _Sql.Selected(New TField("A", "Mov_Precio_Total"))
            _Sql.Selected(New TField("A", "Mov_Comentario"))
            _Sql.Selected(New TField("A", "Mov_Estado"))
            _Sql.Selected(New TField("A", "Mov_Utilizado"))
            _Sql.Selected(New TField("A", "Mov_Interbodega"))
            _Sql.Selected(New TField("A", "Mov_Aplicar_Consignacion"))
            _Sql.Selected(New TField("A", "Mov_Usuario_Aplica"))
            _Sql.Selected(New TField("A", "Mov_Usuario_Anula"))
            _Sql.Selected(New TField("A", "Mov_Usuario_Recibe"))
            _Sql.Selected(New TField("A", "Orden_Id"))
            _Sql.Selected(New TField("A", "Mov_Estado_Interfaz"))

            _Sql.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
            _Sql.From(New TFrom("Bodega", "B", True))

            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            'INTERBODEGA: Para que muestre los movimientos de la sucursal a la que se envio, pondremos en condicion
            _Sql.Where(New TField("A", "Suc_Destino"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            ' There is no "TO" shortcut here, so passing "TO" matches only rows whose Mov_Estado
            ' is literally "TO".
            _Sql.Where(New TField("A", "Mov_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
            'INTERBODEGA:
            'A si solo muestra los movimientos dirigidos a la sucursal en la que esta el bodeguero

            _Sql.Where(New TField("A", "Mov_Tipo_Ajuste"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Ajuste))
            _Sql.Where(New TField("A", "Mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
            _Sql.Where(New TField("A", "Mov_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFechaHasta))

            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ' The join uses the destination branch and warehouse, so Bodega_Nombre in this list
            ' names the receiving warehouse, not the origin one.
            _Sql.Where(New TField("A", "Suc_Destino"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            _Sql.Where(New TField("A", "Bodega_Destino"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))

            _Sql.OrdenBy("A", "Mov_Id", TipoOrden.Descendente)

            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Sql.MSG_Error, "ListaXFechasRecepcion")
                _MsgError = _Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    'MOVIMIENTOS DE AJUSTE----
    'Funcion aplicar Movimiento

    Public Function Aplicar() As Boolean

        Try
            'Permite crear CAI para la interbodega
            Dim ResolucionSucursal As New TSucursalResolucion(_Transaccion.Conexion)


            'Estado_interfaz es "NA" para los movimientos que no se van a enviar a AX, para los otros lleva "PE"
            Dim Estado_Interfaz As String = "NA"


            ' The transaction starts before any reads, so the validations, parameter loads and
            ' resolution activation below all run inside it.
            If _IniciarTransaccion Then _Transaccion.BeginTransaction()

            If Not IsNothing(_Data.Tables("Encabezado").Rows(0)) Then
                Dim encabezado As DataRow = _Data.Tables("Encabezado").Rows(0)
                'Cargar las columnas del Movimiento al Col
                _Cols.Emp_Id = encabezado("Emp_Id")
                ' Keys come from the header row, not from the caller's _Cols. Orden_Id is not
                ' copied here, so the order checks below use whatever _Cols already held.
                ' Mov_Usuario_Aplica must be set in the row before calling.
                _Cols.Suc_Id = encabezado("Suc_Id")
                _Cols.Bodega_Id = encabezado("Bodega_Id")
                _Cols.Mov_Id = encabezado("Mov_Id")
                _Cols.Tipo_Ajuste = encabezado("Mov_Tipo_Ajuste")
                _Cols.Tipo_Id = encabezado("Tipo_Id")
                _Cols.Suc_Destino = encabezado("Suc_Destino")
                _Cols.Bodega_Destino = encabezado("Bodega_Destino")
                _Cols.Usuario_Aplica = encabezado("Mov_Usuario_Aplica")


                ' ValidaEstadoMovimiento signals success with an empty string; any text aborts
                ' through the catch, which rolls back.
                Dim msgerror As String = ValidaEstadoMovimiento()

                If msgerror <> "" Then

                    Throw New Exception(msgerror)

                End If

                ' Only transfers linked to an order (Orden_Id above zero) are also checked with
                ' ValidaEstadoOrdenExpress.
                If _Cols.Tipo_Ajuste = TTipoAjusteInventario.Traslado And _Cols.Orden_Id > 0 Then
                    msgerror = ValidaEstadoOrdenExpress()

                    If msgerror <> "" Then

                        Throw New Exception(msgerror)

                    End If

                End If

                'Se valida si hay resolucion pendiente para la sucursal en interbodega

                'CARGAR PARAMETROS DE LA EMPRESA, SUCURSAL O BODEGA. 

                Dim ParamEmpresa As New TParametrosEmpresa(_Transaccion.Conexion)
                ' The company parameters supply Formato_Pais and Costo_X_Sucursal, the origin
                ' branch supplies Genera_CAI, and the destination branch supplies the interface
                ' settings.
                ParamEmpresa.Load(_Cols.Emp_Id)

                Dim ParamSucursal As New TParametrosSucursal(_Transaccion.Conexion)
                ParamSucursal.Load(_Cols.Emp_Id, _Cols.Suc_Id)

                'Cargando paramentros de sucursal destino para saber si es sucursal administradora
                Dim ParamSuc As New TParametrosSucursal(_Transaccion.Conexion)
                ' This loads even for non-transfers; when Suc_Destino equals Suc_Id it holds the
                ' origin branch's own parameters.
                ParamSuc.Load(_Cols.Emp_Id, _Cols.Suc_Destino)

                'Todo pais que requiera interbodega debe generar un CAI (control administrativo de inventario) que se genera automaticamente

                If _Cols.Tipo_Ajuste = TTipoAjusteInventario.Traslado And (_Cols.Suc_Id <> _Cols.Suc_Destino) Then


                    ' Only the Honduras country format is handled; every other Formato_Pais skips
                    ' resolution activation.
                    Select Case ParamEmpresa.Param.Formato_Pais
                        Case TFormatoPais.Honduras
                            'Si la sucursal genera esta opcion debera generar el CAI
                            If ParamSucursal.Param.Genera_CAI = True Then

                                ' The resolution Col is reset and keyed to the origin branch with
                                ' subdocument type "NR" before activation reads it.
                                ResolucionSucursal.Col.Initialize()
                                ResolucionSucursal.Col.Emp_Id = _Cols.Emp_Id
                                ResolucionSucursal.Col.Suc_Id = _Cols.Suc_Id
                                ResolucionSucursal.Col.SubDoc_Tipo_Consecutivo = "NR"

                                If Not ResolucionSucursal.Activa_Resolucion_Sucursal() Then

                                    ' This branch matches the exact message text returned by
                                    ' TSucursalResolucion, so rewording that message changes the
                                    ' path. When it matches, the method commits instead of rolling
                                    ' back and returns False without calling Save_Msg. Any other
                                    ' activation failure throws and rolls back.
                                    If ResolucionSucursal.MSG_Error = "No hay resolución pendiente para activar" Then
                                        If _IniciarTransaccion Then _Transaccion.Commit()
                                        _MsgError = ResolucionSucursal.MSG_Error
                                        Return False

                                    Else
                                        Throw New Exception(ResolucionSucursal.MSG_Error)
                                    End If
                                End If
                            End If
                    End Select


                End If


                'Si el tipo de interfaz es EMAIL o BASE_DATOS el estado interfaz es PE Y debe esperar el BATCH  
                If ParamSuc.Param.Interfaz_Tercero = True And _
                    (ParamSuc.Param.Interfaz_Cedi_Tipo = ListaTipoInterfazCedi.Email.ToString Or ParamSuc.Param.Interfaz_Cedi_Tipo = ListaTipoInterfazCedi.Base_Datos.ToString) Then
                    ' "PE" is set only when the destination branch has Interfaz_Tercero on and its
                    ' Interfaz_Cedi_Tipo equals the Email or Base_Datos enum name. Every other
                    ' case keeps "NA".
                    Estado_Interfaz = "PE"

                End If

                'Se asigna el estado de Interfaz:  

                _Cols.Estado_Interfaz = Estado_Interfaz

                Cargar_Moneda()

                ' Existing detail and lot rows are deleted before the applied versions are
                ' inserted. Each helper reports through _MsgError, which becomes the thrown
                ' message.
                If Not BorrarDetalle() Then
                    Throw New Exception(_MsgError)
                End If

                If Not BorrarDetalle_Lotes() Then
                    Throw New Exception(_MsgError)
                End If

                ' Costo_X_Sucursal is passed through so the applied detail is costed per branch or
                ' per company, as the company parameter dictates.
                If Not Insertar_Detalle_Aplicado(ParamEmpresa.Param.Costo_X_Sucursal) Then
                    Throw New Exception(_MsgError)
                End If

                If Not Insertar_Detalle_Lote_Aplicado() Then
                    Throw New Exception(_MsgError)
                End If

                ' The adjustment type from _Cols is written back into the row before
                ' Actualizar_Encabezado persists it.
                encabezado("Mov_Tipo_Ajuste") = _Cols.Tipo_Ajuste
                ' ResolucionSucursal.Col carries resolution data only when the HN step ran. Otherwise it
                ' is the freshly created object.
                If Not Actualizar_Encabezado(encabezado, ResolucionSucursal.Col) Then
                    Throw New Exception(_MsgError)
                End If

                'Si el movimiento es tipo de recepcion se actuliza el detalle recibido y el encabezado
                'Se valida el tipo de ajuste para actualizar la cola
                If _Cols.Estado_Interfaz = "PE" Or (_Cols.Tipo_Ajuste = TTipoAjusteInventario.Traslado And _Cols.Orden_Id > 0) Then

                    If _Cols.Estado_Interfaz = "PE" Then
                        If Not Insertar_CEDI_Interfaz_Cola_Envio() Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                    If Not Actualizar_Detalle_Recibido_Automatico(ParamEmpresa.Param.Costo_X_Sucursal) Then
                        Throw New Exception(_MsgError)
                    End If


                    If Not Actualizar_Detalle_Recibido_Lotes_Automatico() Then

                        Throw New Exception(_MsgError)

                    End If

                    If Not Actualizar_Encabezado_RE_Automatico(encabezado) Then
                        Throw New Exception(_MsgError)
                    End If

                End If
            Else
                ' A missing header raises an error, so the catch rolls back and reports it.
                Throw New Exception("No hay encabezado")
            End If

            ' The commit happens only after every step has succeeded; any earlier throw skips it.
            If _IniciarTransaccion Then _Transaccion.Commit()

            Return True

        Catch ex As Exception
            'Si falla el proceso se hace RollBack()
            If _IniciarTransaccion Then _Transaccion.RollBack()

            ' Rollback has already run at this point when this method owns the transaction; the
            ' error is then logged with the exception source and returned as False.
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    'FUNCION PARA RECIBIR MOVIMIENTOS---

    Public Function Recibir() As Boolean

        ' Receives a loaded movement: it marks the detail as received, then the lots when present,
        ' then the header. It uses the same transaction and error pattern as Aplicar.
        Try

            If _IniciarTransaccion Then _Transaccion.BeginTransaction()

            If Not IsNothing(_Data.Tables("Encabezado").Rows(0)) Then
                Dim encabezado As DataRow = _Data.Tables("Encabezado").Rows(0)
                'Cargar las columnas del Movimiento al Col
                _Cols.Emp_Id = encabezado("Emp_Id")
                _Cols.Suc_Id = encabezado("Suc_Id")
                _Cols.Bodega_Id = encabezado("Bodega_Id")
                _Cols.Mov_Id = encabezado("Mov_Id")
                _Cols.Tipo_Ajuste = encabezado("Mov_Tipo_Ajuste")
                _Cols.Tipo_Id = encabezado("Tipo_Id")
                _Cols.Suc_Destino = encabezado("Suc_Destino")
                _Cols.Bodega_Destino = encabezado("Bodega_Destino")
                ' The receiving user is read from the header row, so the caller must set
                ' Mov_Usuario_Recibe before calling.
                _Cols.Usuario_Recibe = encabezado("Mov_Usuario_Recibe")

                Dim ParamEmpresa As New TParametrosEmpresa(_Transaccion.Conexion)
                ' The company parameters are loaded only for Costo_X_Sucursal, which both receipt
                ' helpers use for costing.
                ParamEmpresa.Load(_Cols.Emp_Id)

                If Not Actualizar_Detalle_Recibido(ParamEmpresa.Param.Costo_X_Sucursal) Then
                    Throw New Exception(_MsgError)
                End If
                ' Lots are updated only when _Data carries a "DataMatrix" table; without it, only
                ' the detail and the header are received.
                If _Data.Tables.Contains("DataMatrix") Then
                    If Not Actualizar_Detalle_Lotes_Recibido(ParamEmpresa.Param.Costo_X_Sucursal) Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                ' The header is updated last, after all detail changes have succeeded.
                If Not Actualizar_Encabezado_RE(encabezado) Then
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception("No hay encabezado")
            End If

            If _IniciarTransaccion Then _Transaccion.Commit()

            Return True

        Catch ex As Exception

            ' Any failure in the steps above undoes every receipt write when this method owns the
            ' transaction.
            If _IniciarTransaccion Then _Transaccion.RollBack()

            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
