' Loads external-order headers from the Orden_Exterior_Encabezado table into this table manager's
' data set, using a TQuery built on the current transaction's connection. List fetches one order
' by the company, branch and order id in a ParamFilter. The other three methods take company and
' branch from _Cols and join the warehouse and supplier tables: a supplier list by order state,
' orders by supplier and state, and orders by creation-date range. All four end the same way: on
' success they set _Eof, clear the manager, add the query's table to _Data, empty _MsgError and
' call _Cols.Initialize(); on failure they log through Metodos.Save_Msg, copy the message into
' _MsgError and return False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TOrdenExterior
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Overrides the base List to load the header row or rows whose Emp_Id, Suc_Id and Orden_Id all
    ''' equal Param.Empresa, Param.Sucursal and Param.Id. Returns True even when nothing matches, so
    ''' callers check _Eof rather than the return value to tell "not found" from "loaded".
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            ' The query runs on _Transaccion.Conexion, so it sees the same connection as the rest
            ' of the current transaction.
            Dim Ls_Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Aduana_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Incoterm_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Pais_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Prov_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Transporte_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Entrega"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Confirmacion"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Embarque"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Arribo"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Tipo_Transito"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Comentario"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Bruto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Neto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Descuento"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_ProntoPago"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Descuento_Global"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Impuesto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Estado"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Crea"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Crea"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Aplica"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Aplica"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Anula"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Anula"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Consignacion"))
            ' Orden_Costo_Neto_Dolar and the two Orden_Cubicaje columns are selected here, but
            ' only the first of them appears in ListaXProveedorEstado and ListXFechas, so code
            ' that reads the cubicaje columns needs data loaded by List.
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Neto_Dolar"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Cubicaje_Total"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Cubicaje_Unidad"))

            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Orden_Exterior_Encabezado", "A", True))

            ' All three key filters come from Param; none of them read _Cols, unlike the other
            ' methods in this class.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))

            ' A False from Open means the query failed, not that it returned no rows. An empty
            ' result still takes this branch.
            If Ls_Sql.Open() Then
                ' _Eof is computed from RowCount before anything else is reset. Zero rows gives
                ' _Eof = True with a True return.
                _Eof = (Ls_Sql.RowCount <= 0)
                ' Me.Clear() runs before the new table is added. If the two steps were swapped,
                ' Clear would run over the freshly loaded result.
                Me.Clear()
                Me._Data.Tables.Add(Ls_Sql.Data)
                _MsgError = ""
                ' _Cols.Initialize() runs only after the new table is in _Data.
                _Cols.Initialize()
                Return True
            Else
                ' On failure Me.Clear() is never reached, so _Data still holds whatever the
                ' previous successful load put there. Only _MsgError and the saved message show
                ' that this call failed.
                Metodos.Save_Msg(Me, Ls_Sql.MSG_Error, "List")
                _MsgError = Ls_Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' The catch passes ex.Source as the origin, whereas the Open-failure branch passes the
            ' method name, so logged failures from the two paths carry different origin labels.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the suppliers that have at least one order header in state pEstado for the company and
    ''' branch currently in _Cols, with two columns: the supplier id selected as "Id" and the name
    ''' selected as "Nombre", sorted by name.
    ''' </summary>
    Public Function ListaProveedores(pEstado As String) As Boolean
        Try
            Dim Ls_Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' The alias argument here is " distinct A" instead of "A", so the distinct keyword
            ' travels inside the alias text of this first selected field, while the later field
            ' uses a plain alias.
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField(" distinct A", "Prov_Id", "Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("C", "Prov_Nombre", "Nombre"))

            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Orden_Exterior_Encabezado", "A", True))
            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Proveedor", "C", True))

            ' Company and branch come from _Cols.Emp_Id and _Cols.Suc_Id, which callers set before
            ' calling. They are read into the query before the closing _Cols.Initialize() runs.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Orden_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEstado))
            ' These two field-to-field conditions match each order to its Proveedor row by Prov_Id
            ' and Emp_Id only. The supplier is not matched on branch, and an order with no
            ' matching Proveedor row contributes nothing.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Prov_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Prov_id"))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_id"))

            ' Sorted by supplier name ascending, for example "Alfa" before "Beta". Because of the
            ' distinct columns, a supplier with several orders in the state still shows up once
            ' per distinct id-name pair.
            Ls_Sql.OrdenBy("C", "Prov_Nombre", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)

            If Ls_Sql.Open() Then
                _Eof = (Ls_Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Ls_Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, Ls_Sql.MSG_Error, "ListaProveedores")
                _MsgError = Ls_Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads order headers for the company and branch in _Cols that are in state pEstado, with
    ''' warehouse and supplier names joined in. Passing pProveedor_Id = 0 drops the supplier filter.
    ''' The order id is selected under "Id" and the creation date under "Fecha", so consumers cannot
    ''' reuse column names from List for those two values.
    ''' </summary>
    Public Function ListaXProveedorEstado(pProveedor_Id As Integer, pEstado As String) As Boolean
        Try
            Dim Ls_Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id", "Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Aduana_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("B", "Bodega_Nombre"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Incoterm_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Pais_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Prov_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("C", "Prov_Nombre"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Transporte_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Entrega"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Confirmacion"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Embarque"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Arribo"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Tipo_Transito"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Comentario"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Bruto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Neto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Descuento"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_ProntoPago"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Descuento_Global"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Impuesto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Estado"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Crea", "Fecha"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Crea"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Aplica"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Aplica"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Anula"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Anula"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Consignacion"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Neto_Dolar"))

            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Orden_Exterior_Encabezado", "A", True))
            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Bodega", "B", True))
            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Proveedor", "C", True))

            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            ' Zero is the "any supplier" value. For example, (0, state) returns every supplier's
            ' orders in that state, while (15, state) adds A.Prov_id = 15 to the filters.
            If pProveedor_Id <> 0 Then
                Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Prov_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pProveedor_Id))
            End If
            ' The state filter is added unconditionally, so unlike ListXFechas there is no value
            ' of pEstado that returns all states.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Orden_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEstado))

            ' The warehouse is matched on company, branch and Bodega_Id, so an order whose
            ' warehouse has no Bodega row for that same company and branch is left out of the
            ' result.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("B", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))

            ' The supplier is matched on company and Prov_Id, as in ListaProveedores, so both
            ' methods agree on which orders have a supplier row.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("C", "Prov_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Prov_Id"))

            ' Sorted by Orden_Id descending, so the highest order id comes first in the loaded
            ' table.
            Ls_Sql.OrdenBy("A", "Orden_Id", WELVAVEX.AccesoDatos.TipoOrden.Descendente)

            If Ls_Sql.Open() Then
                _Eof = (Ls_Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Ls_Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, Ls_Sql.MSG_Error, "ListaXProveedorEstado")
                _MsgError = Ls_Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads order headers for the company and branch in _Cols whose creation date falls between
    ''' the two parameters, with the same columns, joins and ordering as ListaXProveedorEstado. The
    ''' state filter comes from _Cols.Estado instead of a parameter, so callers must set that field
    ''' before the call as well.
    ''' </summary>
    Public Function ListXFechas(pFecha_Inicial As Date, pFecha_Final As Date) As Boolean
        Try
            Dim Ls_Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id", "Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Aduana_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("B", "Bodega_Nombre"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Incoterm_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Pais_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Prov_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("C", "Prov_Nombre"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Transporte_Id"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Entrega"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Confirmacion"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Embarque"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Arribo"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Tipo_Transito"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Comentario"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Bruto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Neto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Descuento"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_ProntoPago"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Descuento_Global"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Impuesto"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Estado"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Crea", "Fecha"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Crea"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Aplica"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Aplica"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Anula"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Usuario_Anula"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Consignacion"))
            Ls_Sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Costo_Neto_Dolar"))

            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Orden_Exterior_Encabezado", "A", True))
            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Bodega", "B", True))
            Ls_Sql.From(New WELVAVEX.AccesoDatos.TFrom("Proveedor", "C", True))

            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            ' When _Cols.Estado equals "TO", no state condition is added and orders in every state
            ' within the date range are returned. Any other value, including an empty string, is
            ' compared literally against Orden_Estado.
            If _Cols.Estado <> "TO" Then
                Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Orden_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Estado))
            End If

            ' Both date bounds are inclusive. The creation date goes through TDateTOString with
            ' the YYYY_MM_DD format before it is compared with the Date parameters, so changing
            ' that format changes which rows fall inside the range.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Crea"), WELVAVEX.AccesoDatos.FormatoFechas.YYYYMMdd), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(pFecha_Inicial))
            ' Both date conditions are added together, so if pFecha_Final is earlier than
            ' pFecha_Inicial no row can satisfy both. Open still succeeds, and the call returns
            ' True with _Eof = True.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Orden_Fecha_Crea"), WELVAVEX.AccesoDatos.FormatoFechas.YYYYMMdd), WELVAVEX.AccesoDatos.OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(pFecha_Final))


            ' The same warehouse and supplier matching as ListaXProveedorEstado. An order in the
            ' date range but without matching Bodega or Proveedor rows is left out.
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("B", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))

            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Ls_Sql.Where(New WELVAVEX.AccesoDatos.TField("C", "Prov_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Prov_Id"))

            Ls_Sql.OrdenBy("A", "Orden_Id", WELVAVEX.AccesoDatos.TipoOrden.Descendente)

            ' From here the success and failure handling is identical to the other three methods.
            ' Only the name passed to Save_Msg differs.
            If Ls_Sql.Open() Then
                _Eof = (Ls_Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Ls_Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, Ls_Sql.MSG_Error, "ListXFechas")
                _MsgError = Ls_Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
