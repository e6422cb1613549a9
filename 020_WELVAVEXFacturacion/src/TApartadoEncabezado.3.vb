' Searches, cancels and checks the records of the Apartado table, and loads one record's lines
' together with their related tables. Every query and update runs on the connection of the shared
' _Transaccion. The record and its search scope come from the key values already held in _Cols
' (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id, Estado), so _Cols must be filled before a
' method is called. Results that are kept go into the _Data DataSet as named tables. Every failure
' is logged through Save_Msg and copied into _MsgError, and the methods return False or Nothing
' rather than throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Inventario
Imports Welvavex.Parametros

Partial Public Class TApartadoEncabezado
    Inherits TManagerTable

    ''' <summary>
    ''' Joins Apartado (A) to Cliente (B) through equalities in the Where list, filtered by the
    ''' company, branch and state held in _Cols and by pCadena_Id on the client. The table goes into
    ''' _Data as "Apartado" only when at least one row matches.
    ''' </summary>
    Public Function Buscar_Apartados(ByVal pTipo_Busqueda As String, ByVal pCadena_Id As Integer,
                                 ByVal pFiltro As String) As Boolean
        Try
            Dim Qy As New TQuery(_Transaccion.Conexion)

            With Qy
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "Factura_Id", "Apartado"))
                .Selected(New TField("A", "Apdo_Estado", "Estado"))
                .Selected(New TField("A", "Suc_Id", "Sucursal"))
                .Selected(New TField("A", "Cliente_Id", "Cliente"))
                .Selected(New TField("B", "Cliente_Nombre", "Nombre"))
                .From(New TFrom("Apartado", "A", True))
                .From(New TFrom("Cliente", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Apdo_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
                .Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

                ' Each search code adds one more filter. AP, CC and TC need an exact match; NC and
                ' TO use Parecido with a TConjunto. Any other code, empty included, adds nothing,
                ' so every record for the company, branch, state and chain is returned.
                If pTipo_Busqueda = "AP" Then
                    'por el numero de apartado
                    .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFiltro))
                ElseIf pTipo_Busqueda = "CC" Then
                    'cedula de cliente
                    .Where(New TField("B", "Cliente_Cedula"), OperadoresFiltros.Igual, New TValue(pFiltro))
                ElseIf pTipo_Busqueda = "NC" Then
                    'nombre del cliente
                    .Where(New TField("B", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pFiltro))
                ElseIf pTipo_Busqueda = "TC" Then
                    'telefono de cliente
                    .Where(New TField("B", "Cliente_Telefono"), OperadoresFiltros.Igual, New TValue(pFiltro))
                ElseIf pTipo_Busqueda = "TO" Then
                    'Todas las columnas de la consulta
                    .Where(New TField("convert(varchar,A.Factura_Id) + B.Cliente_Cedula + B.Cliente_Nombre + B.Cliente_Telefono"), OperadoresFiltros.Parecido, New TConjunto(pFiltro))
                End If
            End With

            ' A query that runs but finds no rows returns False without setting _MsgError, so only
            ' _MsgError tells "not found" from a query failure.
            If Qy.Open Then
                If Qy.Data.Rows.Count > 0 Then
                    Qy.Data.TableName = "Apartado"
                    ' If _Data already holds a table named "Apartado", DataSet.Tables.Add throws
                    ' and the Catch turns that into False, so repeated searches need that table
                    ' removed first.
                    _Data.Tables.Add(Qy.Data)
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, Qy.MSG_Error, "Buscar_Apartados")
                _MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Apdo_Estado to "AN" on the one record chosen by the five key columns in _Cols. When
    ''' pTransaccion is True it begins, commits or rolls back its own transaction. When it is False
    ''' it leaves all of that to the caller's open transaction. Unlike Anular, it stamps no update
    ''' date and does no series or inventory work.
    ''' </summary>
    Public Function Anulacion(ByVal pTransaccion As Boolean) As Boolean
        Try
            If pTransaccion Then _Transaccion.BeginTransaction()

            Dim Up As New TUpdate(_Transaccion.Conexion)

            With Up
                .Table = "Apartado"
                .SetValue("Apdo_Estado", New TValue("AN"))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With

            ' Rollback happens here only when this method opened the transaction; otherwise the
            ' caller must undo its own work.
            If Not Up.Execute Then
                Save_Msg(Me, Up.MSG_Error, "Anular")
                _MsgError = Up.MSG_Error
                If pTransaccion Then _Transaccion.RollBack()
                Return False
            End If

            If pTransaccion Then _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            If pTransaccion Then _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always opens its own transaction and runs three steps in order: the state change with an
    ''' update timestamp, DevolverSeries, then the inventory movement for pUsuario_id. A failure at
    ''' any step rolls back all of them, so the record is never left cancelled without its series
    ''' and stock reversed.
    ''' </summary>
    Public Function Anular(ByVal pUsuario_id As Long, ByVal pDatos As DataSet) As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim Up As New TUpdate(_Transaccion.Conexion)

            With Up
                .Table = "Apartado"
                .SetValue("Apdo_Estado", New TValue("AN"))
                .SetValue("Apartado_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With

            If Not Up.Execute Then
                Save_Msg(Me, Up.MSG_Error, "Anular")
                _MsgError = Up.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If

            ' DevolverSeries runs inside the same transaction. On failure this method rolls back
            ' but leaves _MsgError as DevolverSeries set it.
            If Not DevolverSeries() Then
                _Transaccion.RollBack()
                Return False
            End If

            'Generar Movimiento
            If Not Generar_Movimiento_Inventario_Anulacion(pUsuario_id, CInt(_Cols.TipoDoc_id)) Then Throw New Exception(_MsgError)

            ' The commit is reached only after all three steps succeed. A failed inventory
            ' movement throws with its own _MsgError, and the Catch below rolls back and keeps
            ' that message.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the record by the five key columns and returns True when at least one row exists. A
    ''' missing record and a failed query both give False; only the failure sets _MsgError.
    ''' </summary>
    Public Function Exists() As Boolean
        Try
            Dim Qy As New TQuery(_Transaccion.Conexion)

            With Qy
                .Selected(New TField("A", "Emp_Id"))
                .From(New TFrom("Apartado", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With

            If Qy.Open Then
                If Qy.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, Qy.MSG_Error, "Exists")
                _MsgError = Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same key lookup as Exists, but it returns the rows with Apartado_Fec_Actualizacion and
    ''' Apdo_Cancelado, or Nothing both when absent and on error. Its errors are logged under the
    ''' name "Exists".
    ''' </summary>
    Public Function Existe() As DataTable
        Try
            Dim Qy As New TQuery(_Transaccion.Conexion)

            With Qy
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Apartado_Fec_Actualizacion"))
                .Selected(New TField("A", "Apdo_Cancelado"))
                .From(New TFrom("Apartado", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With

            If Qy.Open Then
                If Qy.RowCount > 0 Then
                    Return Qy.Data
                Else
                    Return Nothing
                End If
            Else
                Save_Msg(Me, Qy.MSG_Error, "Exists")
                _MsgError = Qy.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ignores _Cols and scans every company and branch. It joins Cliente and Sucursal for the
    ''' names and keeps records in state "PE" whose Apdo_Vencimiento is on or before today.
    ''' </summary>
    Public Function Existen_Vencidos() As DataTable
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            With Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("C", "Suc_Nombre"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("B", "Cliente_Nombre"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Apdo_Saldo"))
                .Selected(New TField("A", "Apdo_Fecha"))
                .Selected(New TField("A", "Apdo_Vencimiento"))
                .From(New TFrom("Apartado", "A", True))
                .From(New TFrom("Cliente", "B", True))
                .From(New TFrom("Sucursal", "C", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("B", "Cliente_Id"))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))
                ' Now.Date is today at midnight. A due date of yesterday is included, but a due
                ' value holding a time later today is greater than midnight and is left out.
                .Where(New TField("A", "Apdo_Vencimiento"), OperadoresFiltros.MenorOIgual, New TValue(Now.Date))
                .Where(New TField("A", "Apdo_Estado"), OperadoresFiltros.Igual, New TValue("PE"))
            End With

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Return Sql.Data
                Else
                    Return Nothing
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "Exists")
                _MsgError = Sql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds two detail queries over Apartado_Detalle with List_Detail_GenerarQuery, one for lines
    ''' with serials and one for lines without, and unions them into the "Detalle" table. The
    ''' related tables are then loaded and added alongside it.
    ''' </summary>
    Public Function List_Factura_Apartado() As Boolean
        Try
            Dim Registro As New TQuery(_Transaccion.Conexion)
            Dim Registro2 As New TQuery(_Transaccion.Conexion)
            Dim Union As New TUnion(_Transaccion.Conexion)
            Dim Existe As New TExists(_Transaccion.Conexion)
            Dim tImpuestos As DataTable = Nothing
            Dim tDescuentos As DataTable = Nothing
            Dim tSeries As DataTable = Nothing
            Dim tEncabezado As DataTable = Nothing
            Dim tPromociones As DataTable = Nothing
            Dim tObservaciones As DataTable = Nothing

            List_Detail_GenerarQuery(Registro, "Apartado_Detalle")

            Registro.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))

            Dim tParam As New TParametrosEmpresa(_Transaccion.Conexion)
            ' If the company parameters fail to load, no warranty filter is added and every line
            ' with serials is kept.
            If tParam.Load(_Cols.Emp_Id) Then
                If tParam.Param.CargarGarantiasVencidas = False Then
                    Existe.From(New TFrom("Apartado_Detalle_Serie", "E", True))
                    Existe.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    Existe.Where(New TField("E", "Tipodoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
                    Existe.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                    Existe.Where(New TField("E", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                    Existe.Where(New TField("E", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
                    Existe.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                    ' A serial is kept only while Detalle_Fecha plus Detalle_DiasGarantia is at or
                    ' after now. For example, a serial sold 40 days ago with 30 warranty days
                    ' gives a sum 10 days in the past, so it fails.
                    Existe.Where(New TExpOperation(New TField("E", "Detalle_Fecha"), OperacionExp.Suma, New TField("E", "Detalle_DiasGarantia")), OperadoresFiltros.MayorOIgual, New TValue(Now))

                    ' Its line stays in the result only if at least one of its serials passes that
                    ' test. The EXISTS subquery is tied to the detail row through company,
                    ' document type, branch, till, number and article.
                    Registro.AndExits(Existe)
                End If
            End If

            List_Detail_GenerarQuery(Registro2, "Apartado_Detalle")
            Registro2.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))

            ' Detalle_Tiene_Serie is True in one branch and False in the other, so a line appears
            ' in at most one branch of the union.
            Union.AddSql(Registro)
            Union.AddSql(Registro2)

            If Union.Open Then
                ' _Eof records an empty result, yet the method still returns True with an empty
                ' Detalle table.
                _Eof = (Union.RowCount <= 0)

                ' Clear runs after the union has loaded and before this method adds any table to
                ' _Data.
                Clear()
                Union.Data.TableName = "Detalle"
                _Data.Tables.Add(Union.Data)

                ' Each related table is added only when its loader returns True. A loader that
                ' fails is skipped silently and does not change the result.
                If Cargar_Impuestos(False, tImpuestos) Then
                    _Data.Tables.Add(tImpuestos)
                End If

                If Cargar_Descuentos(False, tDescuentos) Then
                    _Data.Tables.Add(tDescuentos)
                End If

                ' Cargar_Series receives the same CargarGarantiasVencidas flag that decided
                ' whether the warranty filter was added above.
                If Cargar_Series(False, tSeries, tParam.Param.CargarGarantiasVencidas) Then
                    _Data.Tables.Add(tSeries)
                End If

                If Cargar_Encabezado(False, tEncabezado) Then
                    _Data.Tables.Add(tEncabezado)
                End If

                If Cargar_Promociones(False, tPromociones) Then
                    _Data.Tables.Add(tPromociones)
                End If

                If Cargar_Observaciones(False, tObservaciones) Then
                    _Data.Tables.Add(tObservaciones)
                End If

                ' _MsgError is cleared and _Cols.Initialize runs only on the success path. A
                ' failed union leaves both unchanged, and _Cols must be filled again before the
                ' key-based methods are used.
                _MsgError = ""

                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Union.MSG_Error, "List_Detail")
                _MsgError = Union.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

End Class
