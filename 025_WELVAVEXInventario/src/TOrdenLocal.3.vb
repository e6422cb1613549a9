' Loads local orders and related data for this table manager with TQuery. Rows are filtered by
' company and branch, which come from _Cols or from the arguments. Every method runs the same
' sequence: build the query on _Transaccion.Conexion and open it. On success it sets _Eof from the
' row count, calls Clear, adds the result table to _Data, blanks _MsgError, calls _Cols.Initialize
' and returns True. On failure it logs through MENSAJES.Metodos.Save_Msg, copies the message into
' _MsgError and returns False, so callers must set the _Cols filter fields before each call.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad


Partial Public Class TOrdenLocal
    Inherits TManagerTable


#Region "Consultas"
    ''' <summary>
    ''' Reads one order header, filtered by the Emp_Id, Suc_Id and Orden_Id values already placed in
    ''' _Cols.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Dim _Sql As TQuery


        Try

            ' If _Transaccion or its connection is Nothing, the NullReferenceException raised here
            ' is handled by the Catch block and the method returns False.
            _Sql = New TQuery(_Transaccion.Conexion)

            ' campos a devolver por el Query
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Orden_Id"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("A", "Prov_Id"))
            _Sql.Selected(New TField("A", "Agencia_Id"))
            _Sql.Selected(New TField("A", "Orden_Descuento_Global"))
            _Sql.Selected(New TField("A", "Orden_Observacion"))
            _Sql.Selected(New TField("A", "Orden_Costo_Bruto"))
            _Sql.Selected(New TField("A", "Orden_Descuento"))
            _Sql.Selected(New TField("A", "Orden_ProntoPago"))
            _Sql.Selected(New TField("A", "Orden_Impuesto"))
            _Sql.Selected(New TField("A", "Orden_Gasto"))
            _Sql.Selected(New TField("A", "Orden_Bonificacion_Monto"))
            _Sql.Selected(New TField("A", "Orden_Costo_Neto"))
            _Sql.Selected(New TField("A", "Orden_Estado"))
            _Sql.Selected(New TField("A", "Orden_Consignacion"))
            _Sql.Selected(New TField("A", "Orden_Fecha_Crea"))
            _Sql.Selected(New TField("A", "Orden_Usuario_Crea"))
            _Sql.Selected(New TField("A", "Orden_Fecha_Aplica"))
            _Sql.Selected(New TField("A", "Orden_Usuario_Aplica"))
            _Sql.Selected(New TField("A", "Orden_Fecha_Anula"))
            _Sql.Selected(New TField("A", "Orden_Usuario_Anula"))
            _Sql.Selected(New TField("A", "Prov_distribuye"))
            _Sql.Selected(New TField("A", "Orden_Fecha_Entrada_Estimada"))
            _Sql.Selected(New TField("A", "Orden_Descuento_Financiero"))
            _Sql.Selected(New TField("A", "Orden_Dias_Descuento_Financiero"))

            ' tablas que entran en la consulta
            _Sql.From(New TFrom("Orden_Local_Encabezado", "A", True))

            ' Condiciones que deben cumplirse, en las tablas
            ' que entran en la consulta
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Sql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            ' Recupera la informacion
            If _Sql.Open Then
                ' An empty result is not a failure: with RowCount 0 the method still returns True,
                ' and only _Eof being True tells the caller that nothing was found.
                _Eof = _Sql.RowCount <= 0

                ' Clear runs before the new table is added, so after the call _Data is meant to
                ' carry only this query's result.
                Me.Clear()

                ' DataSet.Tables.Add throws if the table already belongs to another DataSet. That
                ' exception is caught below like any other.
                _Data.Tables.Add(_Sql.Data)

                _MsgError = ""

                ' Inicializa los registros
                _Cols.Initialize()

                Return True
            Else
                ' The literal method name is passed as the log source so the failing query can be
                ' identified. The Catch path uses ex.Source instead.
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "List")

                _MsgError = _Sql.MSG_Error

                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the dashboard list, with one line per order and the summed quantity of its detail
    ''' lines.
    ''' </summary>
    Function ListaDashboardInvWeb() As Boolean
        Dim _Sql As TQuery


        Try
            ' Left joins keep orders that have no detail lines, no matching warehouse or no
            ' matching provider. The joined columns and the sum then come back as nulls.
            Dim tOrdDet As New TJoin(TTipoJoin.Left, "Orden_Local_Detalle", "D", True)
            Dim tBod As New TJoin(TTipoJoin.Left, "Bodega", "B", True)
            Dim tProv As New TJoin(TTipoJoin.Left, "Proveedor", "C", True)

            ' Detail lines belong to an order through the full company, branch and order key.
            tOrdDet.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            tOrdDet.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            tOrdDet.Where(New TField("D", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            ' The warehouse is matched per company and branch, so the same Bodega_Id can exist in
            ' different branches.
            tBod.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            tBod.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            tBod.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            ' The provider is matched on company and provider only. The Proveedor table is joined
            ' without a branch column.
            tProv.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            tProv.Where(New TField("C", "Prov_id"), OperadoresFiltros.Igual, New TField("A", "Prov_id"))


            _Sql = New TQuery(_Transaccion.Conexion)

            ' campos a devolver por el Query
            _Sql.Selected(New TField("A", "Orden_Id", "Id"))

            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("B", "Bodega_Nombre"))

            _Sql.Selected(New TField("C", "Prov_Nombre", "Proveedor"))

            _Sql.Selected(New TField("A", "Orden_Fecha_Crea", "Fecha"))

            ' Sums D.Detalle_Cantidad and returns it under the name Detalle_Cantidad.
            _Sql.Selected(New TSum(New TField("D", "Detalle_Cantidad", "Detalle_Cantidad"), "Detalle_Cantidad"))

            ' tablas que entran en la consulta
            _Sql.From(New TFrom("Orden_Local_Encabezado", "A", True))
            _Sql.From(tOrdDet)
            _Sql.From(tBod)
            _Sql.From(tProv)


            ' Condiciones que deben cumplirse, en las tablas
            ' que entran en la consulta
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' "TO" disables the state filter, so every order of the company and branch is
            ' returned. Any other value, for example a single state code, adds an equality test on
            ' Orden_Estado.
            If _Cols.Estado <> "TO" Then
                _Sql.Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
            End If


            ' Highest Orden_Id first.
            _Sql.OrdenBy("A", "Orden_Id", TipoOrden.Descendente)


            ' Recupera la informacion
            If _Sql.Open Then
                _Eof = _Sql.RowCount <= 0

                Me.Clear()

                _Data.Tables.Add(_Sql.Data)

                _MsgError = ""

                ' Inicializa los registros
                _Cols.Initialize()

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListaDashboardInvWeb")

                _MsgError = _Sql.MSG_Error

                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists the boleta headers that reference one order. The keys come from the arguments, not
    ''' from _Cols, yet the result still replaces _Data on this order manager.
    ''' </summary>
    Function List_Boletas_X_Orden_Local(pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As Boolean
        Dim _Sql As TQuery

        Try
            _Sql = New TQuery(_Transaccion.Conexion)

            ' campos a devolver por el Query
            _Sql.Selected(New TField("A", "Orden_Id"))
            _Sql.Selected(New TField("A", "Boleta_Id"))

            ' tablas que entran en la consulta
            _Sql.From(New TFrom("Boleta_Local_Encabezado", "A", True))

            ' Condiciones que deben cumplirse, en las tablas
            ' que entran en la consulta
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Sql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))


            ' Every row shares the filtered Orden_Id, so the relative order of the boletas is left
            ' to the database.
            _Sql.OrdenBy("A", "Orden_Id", TipoOrden.Descendente)


            ' Recupera la informacion
            If _Sql.Open Then
                _Eof = _Sql.RowCount <= 0

                Me.Clear()

                _Data.Tables.Add(_Sql.Data)

                _MsgError = ""

                ' Inicializa los registros
                _Cols.Initialize()

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "List_Boletas_X_Orden_Local")

                _MsgError = _Sql.MSG_Error

                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists full order headers created within an inclusive date range, with warehouse and provider
    ''' names.
    ''' </summary>
    Function ListXFechas(pFecha_Inicial As Date, pFecha_Final As Date) As Boolean
        Dim _Sql As TQuery


        Try
            _Sql = New TQuery(_Transaccion.Conexion)

            ' campos a devolver por el Query
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Orden_Id", "Id"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("B", "Bodega_Nombre"))
            _Sql.Selected(New TField("A", "Prov_Id"))
            _Sql.Selected(New TField("C", "Prov_Nombre", "Proveedor"))
            _Sql.Selected(New TField("A", "Agencia_Id"))
            _Sql.Selected(New TField("A", "Orden_Descuento_Global"))
            _Sql.Selected(New TField("A", "Orden_Observacion"))
            _Sql.Selected(New TField("A", "Orden_Costo_Bruto"))
            _Sql.Selected(New TField("A", "Orden_Descuento"))
            _Sql.Selected(New TField("A", "Orden_ProntoPago"))
            _Sql.Selected(New TField("A", "Orden_Impuesto"))
            _Sql.Selected(New TField("A", "Orden_Gasto"))
            _Sql.Selected(New TField("A", "Orden_Bonificacion_Monto"))
            _Sql.Selected(New TField("A", "Orden_Costo_Neto"))
            _Sql.Selected(New TField("A", "Orden_Estado"))
            _Sql.Selected(New TField("A", "Orden_Consignacion"))
            _Sql.Selected(New TField("A", "Orden_Fecha_Crea", "Fecha"))
            _Sql.Selected(New TField("A", "Orden_Usuario_Crea"))
            _Sql.Selected(New TField("A", "Orden_Fecha_Aplica"))
            _Sql.Selected(New TField("A", "Orden_Usuario_Aplica"))
            _Sql.Selected(New TField("A", "Orden_Fecha_Anula"))
            _Sql.Selected(New TField("A", "Orden_Usuario_Anula"))
            _Sql.Selected(New TField("A", "Prov_distribuye"))
            _Sql.Selected(New TField("A", "Orden_Fecha_Entrada_Estimada"))
            _Sql.Selected(New TField("A", "Orden_Descuento_Financiero"))
            _Sql.Selected(New TField("A", "Orden_Dias_Descuento_Financiero"))

            ' tablas que entran en la consulta
            _Sql.From(New TFrom("Orden_Local_Encabezado", "A", True))
            _Sql.From(New TFrom("Bodega", "B", True))
            _Sql.From(New TFrom("Proveedor", "C", True))

            ' Condiciones que deben cumplirse, en las tablas
            ' que entran en la consulta
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Same "TO" rule as the dashboard list: "TO" means all states.
            If _Cols.Estado <> "TO" Then
                _Sql.Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
            End If

            ' Orden_Fecha_Crea is converted to a YYYYMMdd string so its time of day is ignored.
            ' Both bounds are inclusive, so an order created at any hour of the final day passes
            ' the upper bound.
            _Sql.Where(New TDateTOString(New TField("A", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            _Sql.Where(New TDateTOString(New TField("A", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))


            ' Warehouse link on company, branch and Bodega_Id.
            _Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            _Sql.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            ' Provider link on provider and company only, as in the dashboard join.
            _Sql.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            _Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))


            _Sql.OrdenBy("A", "Orden_Id", TipoOrden.Descendente)


            ' Recupera la informacion
            If _Sql.Open Then
                _Eof = _Sql.RowCount <= 0

                Me.Clear()

                _Data.Tables.Add(_Sql.Data)

                _MsgError = ""

                ' Inicializa los registros
                _Cols.Initialize()

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListXFechas")

                _MsgError = _Sql.MSG_Error

                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists the providers that have at least one order in the given state for the company and
    ''' branch in _Cols.
    ''' </summary>
    Function ListaProveedores(pEstado As String) As Boolean
        Dim _Sql As TQuery


        Try
            _Sql = New TQuery(_Transaccion.Conexion)

            ' campos a devolver por el Query
            _Sql.Selected(New TField(" distinct A", "Prov_Id", "Id"))
            _Sql.Selected(New TField("C", "Prov_Nombre", "Nombre"))

            ' tablas que entran en la condición
            _Sql.From(New TFrom("Orden_Local_Encabezado", "A", True))
            _Sql.From(New TFrom("Proveedor", "C", True))

            ' Condiciones que deben cumplirse, en las tablas
            ' que entran en la consulta
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' pEstado is compared as given. There is no "TO" shortcut here, so passing "TO" only
            ' matches orders whose state really is "TO".
            _Sql.Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(pEstado))

            ' Implicit inner join to Proveedor on provider and company, so orders whose provider
            ' row is missing are dropped.
            _Sql.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            _Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            ' Alphabetical by provider name, for display in a pick list.
            _Sql.OrdenBy("C", "Prov_Nombre", TipoOrden.Ascendente)

            ' Recupera la informacion
            If _Sql.Open Then
                _Eof = _Sql.RowCount <= 0

                Me.Clear()

                _Data.Tables.Add(_Sql.Data)

                _MsgError = ""

                ' Inicializa los registros
                _Cols.Initialize()

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListaProveedores")

                _MsgError = _Sql.MSG_Error

                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region


End Class
