' Adds the operations of the exterior boleta manager that run on the open transaction's
' connection: applying and recalculating a boleta through stored procedures, loading the
' calculation line for a scanned article, and listing applied boletas for one article. Each
' operation reports failure by returning False after passing the text to Save_Msg and storing it
' in _MsgError, whether the procedure, the query or an exception failed. Aplicar takes its keys
' from the header row in _Data, while Calcular and Scaneo use keys the caller has already placed
' in _Cols and _ColsDetalle.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports System.Linq.Enumerable

Partial Public Class TBoletaExterior
    Inherits TManagerTable


    'Boleta de exterior

    'Variables 



    Public Overloads Function Aplicar(ByVal pEsConsignacion As Boolean, ByVal pMantenerTransito As Boolean) As Boolean

        ' Applies the boleta in two steps: the header is saved through Modify_Aplicar, then
        ' Inv_Boleta_Exterior_Aplicar runs with the keys, provider, user and exchange rate. _Data
        ' must already hold an Encabezado and a Detalle table with at least one row each.
        Dim vDatos As DataRow

        Try
            ' A missing table or an empty Rows collection throws here, and the Catch turns that
            ' into a False result.
            vDatos = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = CInt(vDatos("Emp_Id"))
            _Cols.Suc_Id = CInt(vDatos("Suc_Id"))
            _Cols.Bodega_Id = CInt(vDatos("Bodega_Id"))
            _Cols.Boleta_Id = CInt(vDatos("Boleta_Id"))
            Dim vBoleta_Id As Int32 = _Cols.Boleta_Id
            _Cols.Calculo_Id = CInt(vDatos("Calculo_Id"))

            ' If this step fails the stored procedure is never called, and the message is whatever
            ' Modify_Aplicar left behind.
            If Not Modify_Aplicar() Then
                Return False
            End If

            ' Only the first detail row is read, so its Detalle_Tipo_Cambio is the single rate
            ' sent to the procedure for the whole boleta.
            vDatos = _Data.Tables("Detalle").Rows(0)

            ' The provider comes from the header row again, not from the detail row just loaded
            ' into vDatos.
            _Proveedor = CInt(_Data.Tables("Encabezado").Rows(0)("Prov_Id"))

            Dim vSp As New TStoreProcedure(_Transaccion.Conexion)
            vSp.SpName = "Inv_Boleta_Exterior_Aplicar"

            ' Parameters are added without names, so this order is what the procedure receives and
            ' must stay in step with its parameter list.
            vSp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Cols.Bodega_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Cols.Boleta_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Cols.Calculo_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Proveedor), TTipoParamSP.Input)
            vSp.Param(New TValue(pEsConsignacion), TTipoParamSP.Input)
            ' Usuario_Aplica is not read from the header row, so the caller must set it on _Cols
            ' before calling Aplicar.
            vSp.Param(New TValue(_Cols.Usuario_Aplica), TTipoParamSP.Input)
            vSp.Param(New TValue(vDatos("Detalle_Tipo_Cambio")), TTipoParamSP.Input)
            vSp.Param(New TValue(pMantenerTransito), TTipoParamSP.Input)
            If Not vSp.Execute() Then
                Save_Msg(Me, vSp.MSG_Error, "Aplicar")
                _MsgError = vSp.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Function Anular() As Boolean


    End Function

    ''' <summary>
    ''' Saves the current state through Modify, then has INV_Boleta_Exterior_Calcular recompute the
    ''' boleta from the keys already in _Cols. The procedure is skipped when Modify fails.
    ''' </summary>
    Function Calcular() As Boolean


        Try
            If Not Modify() Then
                Return False
            End If

            Dim vSp As New TStoreProcedure(_Transaccion.Conexion)
            vSp.SpName = "INV_Boleta_Exterior_Calcular"

            vSp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Cols.Bodega_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Cols.Boleta_Id), TTipoParamSP.Input)
            vSp.Param(New TValue(_Cols.Calculo_Id), TTipoParamSP.Input)
            ' _TipoDiferencia is sent as it stands, so it must be set before the call.
            vSp.Param(New TValue(_TipoDiferencia), TTipoParamSP.Input)

            If Not vSp.Execute() Then
                Save_Msg(Me, vSp.MSG_Error, "Calcular")
                _MsgError = vSp.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the calculation line for the article in _ColsDetalle.Articulo_Id and adds it to _Data
    ''' as a new table. It returns False when the article, its branch record or a matching line
    ''' cannot be found.
    ''' </summary>
    Function Scaneo(ByVal pbodega As Int32, ByVal pOrden_Id As Int32) As Boolean

        Try
            Dim vArticulo As New TArticulo(_Transaccion.Conexion)
            Dim vArticulo_Sucursal As New TArticuloXSucursal(_Transaccion.Conexion)
            Dim VTipoCambio As New TMonedaCambio(_Transaccion.Conexion)


            Cargar_Moneda()

            ' The scanned id is replaced by its equivalent article, so every lookup and filter
            ' below uses the resolved id.
            _ColsDetalle.Articulo_Id = vArticulo.Determina_Equivalente(_Cols.Emp_Id, _ColsDetalle.Articulo_Id)

            vArticulo.Col.Emp_Id = _Cols.Emp_Id
            vArticulo.Col.Articulo_Id = _ColsDetalle.Articulo_Id


            If Not vArticulo.ListKey Then
                Save_Msg(Me, "Error listkey de Articulo", "Scaneo")
                _MsgError = vArticulo.MSG_Error
                Return False
            End If

            vArticulo_Sucursal.Col.Emp_Id = _Cols.Emp_Id
            vArticulo_Sucursal.Col.Suc_Id = _Cols.Suc_Id
            vArticulo_Sucursal.Col.Articulo_Id = vArticulo.Col.Articulo_Id

            ' The branch record is needed for Costo_Actual, which the query returns as a fixed
            ' column.
            If Not vArticulo_Sucursal.ListKey Then
                Save_Msg(Me, "Error listkey de Articulo Sucursal", "Scaneo")
                _MsgError = vArticulo_Sucursal.MSG_Error
                Return False
            End If

            Dim vQry As New TQuery(_Transaccion.Conexion)

            vQry.Selected(New TField("A", "Emp_Id"))
            vQry.Selected(New TField("A", "Suc_Id"))
            vQry.Selected(New TField("F", "Bodega_Id"))
            vQry.Selected(New TField("A", "Calculo_Id"))
            vQry.Selected(New TField("A", "Detalle_Id"))
            vQry.Selected(New TField("A", "Articulo_Id"))
            ' Name and cost columns are constant values from the loaded objects, repeated on every
            ' returned row, not read from the joined tables.
            vQry.Selected(New TValue(vArticulo.Col.Nombre, "Articulo_Nombre"))
            vQry.Selected(New TField("Orden", "Detalle_Transito"))
            vQry.Selected(New TField("A", "Detalle_Fecha"))
            '“Detalle_cantidad” pasa a llamarse bultos
            vQry.Selected(New TField("A", "Detalle_Cantidad", "Detalle_Bulto"))
            '"Detalle_Cantidad_Entrada" pasa a llamarse Detalle_Cantidad " 
            vQry.Selected(New TField("A", "Detalle_Cantidad_Entrada", "Detalle_Cantidad"))
            ' Bonus is always returned as the text "0".
            vQry.Selected(New TValue("0", "Detalle_Bonifica"))
            'Detalle_Costo_Unitario_Proy pasa a ser Detalle_Costo_Unitario
            vQry.Selected(New TField("A", "Detalle_Costo_Unitario_Proy", "Detalle_Costo_Unitario"))
            vQry.Selected(New TField("A", "Detalle_Por_Descuento"))
            vQry.Selected(New TField("A", "Detalle_Descuento"))
            'Detalle_Costo_Total_Proy pasa a ser Detalle_Costo_Total
            vQry.Selected(New TField("A", "Detalle_Costo_Total_Proy", "Detalle_Costo_Total"))
            vQry.Selected(New TValue(vArticulo.Col.Ultimo_Costo_Dolar, "AxS_Ultimo_Costo_Dolar"))
            vQry.Selected(New TValue(vArticulo_Sucursal.Col.Costo_Actual, "AxS_Costo_Actual"))
            vQry.Selected(New TField("B", "Calculo_TC_Proyectado"))
            ' factor unitario se ha creado en Articulo
            vQry.Selected(New TField("E", "Articulo_Factor_Unitario", "Detalle_Factor_Unitario"))
            vQry.Selected(New TField("A", "Detalle_Pedido_Esp"))

            vQry.Selected(New TField("E", "Articulo_Decimales"))
            ' The five sources are joined only through the Where conditions below.
            vQry.From(New TFrom("Calculo_Detalle", "A", True))
            vQry.From(New TFrom("Calculo_Encabezado", "B", True))
            vQry.From(New TFrom("Articulo", "E", True))
            vQry.From(New TFrom("Bodega", "F", True))
            vQry.From(New TFrom("Orden_Exterior_Detalle", "Orden", True))

            vQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vQry.Where(New TField("A", "Calculo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_Id))
            vQry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Articulo_Id))
            ' Consolidado_Id must already be set on _ColsDetalle, otherwise the filter compares
            ' against its current value and can match nothing.
            vQry.Where(New TField("A", "Consolidado_id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Consolidado_Id))
            vQry.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            vQry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQry.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            vQry.Where(New TField("B", "Calculo_Id"), OperadoresFiltros.Igual, New TField("A", "Calculo_Id"))
            vQry.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQry.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            vQry.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQry.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' Bodega is matched to the pbodega argument rather than to a column of the calculation
            ' line. A warehouse missing for that company and branch therefore yields no rows.
            vQry.Where(New TField("F", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pbodega))


            ' The order detail line is matched by company, branch, order and article, and supplies
            ' Detalle_Transito.
            vQry.Where(New TField("Orden", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQry.Where(New TField("Orden", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            vQry.Where(New TField("Orden", "Orden_id"), OperadoresFiltros.Igual, New TField("A", "Orden_id"))
            vQry.Where(New TField("Orden", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If vQry.Open Then
                ' With no matching line the method returns False without setting _MsgError.
                If vQry.RowCount <= 0 Then
                    Return False
                Else
                    ' The result is added beside the tables already in _Data, and
                    ' LlenarArticuloEnCaculoImp runs only after it is there.
                    _Data.Tables.Add(vQry.Data)
                End If
            Else
                Save_Msg(Me, vQry.MSG_Error, "Scaneo")
                _MsgError = vQry.MSG_Error
                Return False
            End If

            LlenarArticuloEnCaculoImp()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lists the applied boletas for one article, provider and date range, newest first. The result
    ''' replaces the contents of _Data.
    ''' </summary>
    Public Function CosultaBoletasArticulos(ByVal Param As ParamFilter) As Boolean


        Try
            Dim Articulo As New TArticulo(_Transaccion.Conexion)
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Articulo.Col.Emp_Id = Param.Empresa
            Articulo.Col.Articulo_Id = Param.Articulo
            ' The article is loaded only for its name, which is returned as a constant column. The
            ' result of ListKey is not checked.
            Articulo.ListKey()


            'con esta funcion puedes crear columnas temporales de tu preferencia y asignarle un valor libre
            Qry.Selected(New TValue(Articulo.Col.Nombre, "Articulo_Nombre"))
            Qry.Selected(New TField("P", "Prov_Nombre"))
            Qry.Selected(New TField("P", "Prov_Id"))
            Qry.Selected(New TField("E", "Boleta_Fecha_Aplica", "Fecha"))
            Qry.Selected(New TField("E", "Boleta_Id"))
            Qry.Selected(New TField("E", "Orden_Id"))
            Qry.Selected(New TField("D", "Detalle_Cantidad", "Cantidad"))
            Qry.Selected(New TField("D", "Detalle_Bonificacion", "Bonificacion"))
            Qry.Selected(New TField("D", "Detalle_Costo_Neto", "Costo_Neto"))

            Qry.From(New TFrom("Proveedor", "P", True))
            Qry.From(New TFrom("Boleta_Exterior_Encabezado", "E", True))
            Qry.From(New TFrom("Boleta_Exterior_Detalle", "D", True))


            Qry.Where(New TField("P", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("P", "Emp_id"))
            Qry.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Only boletas in state "AP" are included.
            Qry.Where(New TField("E", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            ' The two comparisons form a range that includes both ends; for example, FechaDesde
            ' and FechaHasta on the same day return that day's boletas.
            Qry.Where(New TField("E", "Boleta_Fecha_Aplica"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Qry.Where(New TField("E", "Boleta_Fecha_Aplica"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
            Qry.Where(New TField("E", "Prov_id"), OperadoresFiltros.Igual, New TField("P", "Prov_id"))

            Qry.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            Qry.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            Qry.Where(New TField("D", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_Id"))
            Qry.Where(New TField("D", "Boleta_Id"), OperadoresFiltros.Igual, New TField("E", "Boleta_Id"))
            ' The filter uses Articulo.Col.Articulo_Id, which is Param.Articulo unless ListKey
            ' changes it.
            Qry.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TValue(Articulo.Col.Articulo_Id))
            Qry.OrdenBy("E", "Boleta_Fecha_Aplica", TipoOrden.Descendente)


            If Qry.Open Then

                ' An empty result still returns True; callers tell it apart through _Eof.
                _Eof = Qry.RowCount <= 0
                ' Clear runs before the new table is added, so earlier tables are gone when the
                ' results arrive.
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                Return True

            Else
                Save_Msg(Me, Qry.MSG_Error, "CosultaBoletasArticulos")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
